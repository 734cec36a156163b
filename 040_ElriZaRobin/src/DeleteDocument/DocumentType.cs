namespace ElriZa.Robin.DeleteDocument
{
    /// <summary>
    /// Tells whether a Word document or an Excel workbook is being deleted.
    /// </summary>
    public enum DocumentType
    {
        Document,
        Workbook,
        // The dialog's own name for the Word document case.
        Template = Document
    }
}
