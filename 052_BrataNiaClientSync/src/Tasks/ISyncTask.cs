/*
 * A named unit of sync work, run by calling DoSync.
 */
namespace BrataNia.Client.Sync.Tasks
{
    public interface ISyncTask
    {
        void DoSync();

        string Name { get; }
    }
}
