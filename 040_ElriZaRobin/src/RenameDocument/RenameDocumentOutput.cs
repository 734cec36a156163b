namespace ElriZa.Robin.RenameDocument
{
    public class RenameDocumentOutput
    {
        public string NewDocumentName { get; set; }
    }
}
