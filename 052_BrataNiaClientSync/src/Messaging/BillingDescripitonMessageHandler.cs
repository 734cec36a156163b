/*
 * Handles a BillingDescription message by fetching the firm's billing description from the query
 * service with the current context's token and saving it to the accounting data repository. The
 * message body is never read; its arrival only triggers the refresh.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Services;
using log4net;
using BrataNia.Common;
using Leap.Common.ApiClient;

namespace BrataNia.Client.Sync.Messaging
{
    internal class BillingDescripitonMessageHandler: AbstractMessageHandler
    {
        private readonly ISyncQueryService _queryService;
        private readonly IAccountingDataRepository _accountingDataRepository;

        public BillingDescripitonMessageHandler() : this(null, null)
        {
        }

        public BillingDescripitonMessageHandler(ISyncQueryService queryService, IAccountingDataRepository repository) : base(MessageType.BillingDescription)
        {
            // A null query service is replaced by a new SyncQueryService, while a null repository
            // is resolved from the object builder.
            _queryService = queryService ?? new SyncQueryService();
            _accountingDataRepository = repository ?? ObjectBuilderFactory.Instance().GetBuilder().Get<IAccountingDataRepository>();
        }

        public override void Handle(Message message)
        {
            var token = ContextManager.CurrentContext.Token;
            var billingDescription = _queryService.QueryFirmBillingDescription(token);
            // The value is saved exactly as the query service returned it.
            _accountingDataRepository.SaveBillingDescription(billingDescription);
        }
    }
}
