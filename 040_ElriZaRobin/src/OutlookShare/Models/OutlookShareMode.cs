namespace ElriZa.Robin.OutlookShare.Models
{
    public enum OutlookShareMode
    {
        ShareDocument,

        InsertDocumentLink,

        // The names the dialog and the Outlook add-in use for the same two modes.
        Attach = ShareDocument,
        Attache = ShareDocument,
        Embeded = InsertDocumentLink
    }
}
