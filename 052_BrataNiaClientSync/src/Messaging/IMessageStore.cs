/*
 * Stores contract Message objects keyed by an integer id, and supports listing the whole store and
 * counting it alongside save and delete.
 */
using System.Collections.Generic;
using BrataNia.Contracts.DataContracts;

namespace BrataNia.Client.Sync.Messaging
{
    public interface IMessageStore
    {
        Message Fetch(int messageId);
        IEnumerable<Message> FetchAll();
        void Save(Message message);
        void Delete(Message message);
        int Count();
    }
}
