/*
 * Image files queued by size: take the next small, medium or big file, then remove it from the
 * send folder or move it to the poison folder.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface IImageDocumentFileRepository : IRepository
    {
        void RemoveFromSendFolder(string file);
        void MoveToPoisonFolder(string file);
        string GetNextSmallFile();
        string GetNextMediumFile();
        string GetNextBigFile();
    }
}
