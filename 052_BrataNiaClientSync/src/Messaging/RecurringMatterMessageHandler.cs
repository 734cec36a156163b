/*
 * Fetches a recurring matter from the server's query service when a recurring matter message
 * arrives and saves it through the recurring matter repository. The message supplies only the
 * record id, and the matter's XML comes from the query result.
 */
using Message = Leap.SyncMessage.Common.Models.Read.Message;
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using System;

namespace BrataNia.Client.Sync.Messaging
{
    /// <summary>
    /// recurring matter message is a update matter message for server
    /// it will only udpate the local database part. will not throw matter changed event
    /// </summary>
    class RecurringMatterMessageHandler : AbstractMessageHandler
    {
        private readonly IRecurringMatterRepository _recurringMatterRepo;
        public RecurringMatterMessageHandler(IRecurringMatterRepository recurringMatterRepo)
            : base(MessageType.RecurringMatter)
        {
            // A null repository is resolved from the shared object builder, which is the path the
            // parameterless constructor takes.
            _recurringMatterRepo = recurringMatterRepo ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IRecurringMatterRepository>();
        }

        public RecurringMatterMessageHandler()
            : this(null)
        {
        }

        public override void Handle(Message message)
        {
            if (message == null)
            {
                throw new ArgumentNullException(nameof(message));
            }
            // Other message types are rejected even on a direct call, because the query below
            // always asks for recurring matter data.
            if (!CanHandle(message.MessageType))
            {
                throw new InvalidOperationException("RecurringMatterMessageHandler can not handle " + message.MessageType);
            }

            var proxy = new ProxyFactory().CreateQueryServiceProxy();
            // RecordId is passed as it is, so a message without one reaches the service with null.
            // The result must be XmlSyncData, or the cast throws.
            var data = (XmlSyncData)proxy.QueryData(Configuration.ContextManager.CurrentContext.Token, SyncDataType.RecurringMatter, message.RecordId);
            var recurringMatter = new RecurringMatter(data.GetXml());

            // Saved with true as the second argument, the same as the mailing handler's save.
            _recurringMatterRepo.Save(recurringMatter, true);
        }
    }
}
