/*
 * Holds one integer message count, which callers read with GetCount and overwrite with SetCount.
 */
namespace BrataNia.Client.Sync.Messaging
{
    public interface ISyncMessageCount
    {
        int GetCount();
        void SetCount(int count);
    }
}
