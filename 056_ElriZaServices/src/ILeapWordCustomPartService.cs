using Microsoft.Office.Interop.Word;
using ElriZa.Content.Repository;

/// <summary>
/// Reads and writes the add-in's own custom part inside a Word document.
/// </summary>
public interface ILeapWordCustomPartService
{
    void CombineWordCustomPart(Document document, Document container);
    void WriteCursorPosition(Document document, string position);
    /// <summary>
    /// Has a matching UpdateElriZaProcessing that sets the same flag through an IDataStore.
    /// </summary>
    void WriteElriZaProcessing(Document document, bool isProcessing);
    void UpdateElriZaProcessing(bool elriZaProcessing, IDataStore dataStore);
}
