/*
 * Names the automation actions; SaveASAndClose and SaveToMatter share values with CloseDocument
 * and SaveDocumentVersion.
 */
namespace ElriZa.Services.Contracts
{
    public enum AutomationActions
    {
        PasteWithFields,
        CloseDocument,
        SaveDocumentVersion,
        SaveASAndClose = CloseDocument, SaveToMatter = SaveDocumentVersion
    }
}
