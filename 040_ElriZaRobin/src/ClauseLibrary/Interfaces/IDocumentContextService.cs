using ElriZa.Services.Contracts;

namespace ElriZa.Robin.ClauseLibrary.Interfaces
{
    /// <summary>
    /// Shared state for the folder currently shown.
    /// </summary>
    public interface IDocumentContextService
    {
        Folder CurrentFolder { get; set; }
        int Width { get; set; }
        bool IsClauseFolder { get; set; }
    }
}
