/*
 * Internal contract that ensures the local database exists and downloads a content database from a
 * URL.
 */
namespace BrataNia.Client.Sync.Repositories
{
    interface IContentDatabaseRepository
    {
        void EnsureLeapDatabase();
        void DownloadContentDatabase(string url);
    }
}
