using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Services.Contracts;

namespace ElriZa.Robin.ClauseLibrary.Services
{
    /// <summary>
    /// Holds the folder, width and clause-folder flag as plain settable state with no validation.
    /// </summary>
    public class DocumentContextService : IDocumentContextService
    {
        public DocumentContextService() { }

        public Folder CurrentFolder { get; set; }

        public int Width { get; set; }

        public bool IsClauseFolder { get; set; }
    }
}
