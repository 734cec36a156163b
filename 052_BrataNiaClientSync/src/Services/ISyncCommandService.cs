/*
 * Sync commands keyed by Guid: delete searches, record acceptance of search terms, move a search
 * to a matter, and delete an instance or a sync message.
 */
using System;
using System.Collections.Generic;
using BrataNia.Client.Sync.Responses;

namespace BrataNia.Client.Sync.Services
{
    public interface ISyncCommandService
    {
        /// <summary>
        /// Takes many search ids but only one request id for the whole batch.
        /// </summary>
        void DeleteSearch(IEnumerable<Guid> searchIdList, Guid requestId);
        void SaveSearchTermsAcceptance(Guid instanceId, Guid requestId);
        void MoveSearchToMatter(Guid searchId, Guid matterId);
        void DeleteInstance(Guid instanceGuid);
        void DeleteSyncMessage(Guid messageId);
    }
}
