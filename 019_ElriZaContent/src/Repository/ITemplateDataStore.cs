using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Templates.AppData;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Content.Repository
{
    /// <summary>
    /// Reads template data stored in a Word document.
    /// </summary>
    public interface ITemplateDataStore
    {
        /// <summary>
        /// Returns a template object from the populated custom xml part of the 
        /// word document.
        /// </summary>
        LeapTemplate GetTemplate(Document wordDocument);

        LeapTemplate GetTemplate(IWordDocumentProvider wordDocumentProvider);

        string GetTemplateRawValue(IWordDocumentProvider wordDocumentProvider, string xpath);

        void Save(IWordDocumentProvider wordDocumentProvider, LeapTemplate template);
    }
}
