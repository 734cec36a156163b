/*
 * Supplies SequentialFileId values, one for each call to Next.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Messaging
{
    public interface IMessageFileIdManager
    {
        SequentialFileId Next();
    }
}
