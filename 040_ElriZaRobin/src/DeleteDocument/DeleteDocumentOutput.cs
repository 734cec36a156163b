namespace ElriZa.Robin.DeleteDocument
{
    /// <summary>
    /// Holds the result the dialog hands back to its caller.
    /// </summary>
    public class DeleteDocumentOutput
    {
        public string DeleteReason { get; set; }
    }
}
