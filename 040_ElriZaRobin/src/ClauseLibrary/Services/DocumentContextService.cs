using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Services.Contracts;
using ElriZa.Services;
using ElriZa.LeapEventsService;

namespace ElriZa.Robin.ClauseLibrary.Services
{
    /// <summary>
    /// Holds the folder, width, clause-folder flag and the document the library inserts into as
    /// plain settable state with no validation.
    /// </summary>
    public class DocumentContextService : IDocumentContextService
    {
        public DocumentContextService() { }

        public Folder CurrentFolder { get; set; }

        public int Width { get; set; }

        public bool IsClauseFolder { get; set; }

        public TalveRexumentInfo CurrentTalveRexumentInfo { get; set; }

        public ILeapEventsService LeapEventService { get; set; }
    }
}
