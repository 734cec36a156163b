/*
 * Per-document clause library state: document info, events service, the open folder, a width and
 * whether that folder is a clause folder.
 */
using ElriZa.Services.Contracts;
using ElriZa.LeapEventsService;
using ElriZa.Services;

namespace ElriZa.Robin.ClauseLibrary.Interfaces
{
    public interface IDocumentContextService
    {
        TalveRexumentInfo CurrentTalveRexumentInfo { get; set; }
        ILeapEventsService LeapEventService { get; set; }
        Folder CurrentFolder { get; set; }
        int Width { get; set; }
        bool IsClauseFolder { get; set; }
    }
}
