/*
 * File-based send queue: GetNextFile returns a file, which is then removed from the send folder or
 * moved to the poison folder.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface IDocumentRegisterFileRepository : IRepository
    {
        void RemoveFromSendFolder(string file);
        void MoveToPoisonFolder(string file);
        string GetNextFile();
    }
}
