namespace ElriZa.Robin.OutlookShare.Models
{
    public enum OutlookShareMode
    {
        ShareDocument,

        InsertDocumentLink
    }
}
