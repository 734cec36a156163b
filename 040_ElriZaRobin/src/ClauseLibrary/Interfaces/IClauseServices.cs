using System.Threading.Tasks;
using ElriZa.LeapEventsService;
using ElriZa.Services;
using ElriZa.Services.Contracts;

namespace ElriZa.Robin.ClauseLibrary.Interfaces
{
    /// <summary>
    /// Inserts a library clause (a precedent document) at the selection of a Word document.
    /// </summary>
    public interface IClauseLibraryService
    {
        Task InsertClause(ITalveRexumentInfo talveRexumentInfo, ClauseInfo clauseInfo, ILeapEventsService leapEventsService);
    }

    /// <summary>
    /// Remembers, inside the document, which clause folder the library last showed for it.
    /// </summary>
    public interface IClauseFolderService
    {
        string GetClauseFolderId(TalveRexumentInfo talveRexumentInfo);

        void SetClauseFolderId(TalveRexumentInfo talveRexumentInfo, string clauseFolderId);
    }
}
