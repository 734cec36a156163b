/*
 * Builds the fixed list of message handlers on the first call and caches it, so later calls return
 * the same handler instances. Each handler is created with its parameterless constructor and
 * therefore gets that constructor's default dependencies. Handlers that resolve services from the
 * object builder in their constructors, such as InstanceRetiredMessageHandler and
 * RemoveSusbcriptionMessageHandler, do so when the list is first built, not per message.
 */
using BrataNia.Client.Sync.Messaging.Handlers;
using System.Collections.Generic;
using Leap.SyncMessage.Common.Models;

namespace BrataNia.Client.Sync.Messaging
{
    public class MessageHandlerFactory : IMessageHandlerFactory
    {
        /// <summary>
        /// Null until the first call completes; afterwards it holds the cached handler list.
        /// </summary>
        List<IMessageHandler> _handlers;
        public IEnumerable<IMessageHandler> CreateMessageHandlers()
        {
            // The field is assigned only after every constructor in the initializer has run. If
            // any of them throws, the field stays null and the next call builds the whole list
            // again. Handlers are enumerated in the order written here.
            return _handlers ?? (_handlers = new List<IMessageHandler>()
            {
                new MatterListEntryMessageHandler(),
                new CardListEntryMessageHandler(),
                new PersonListEntryMessageHandler(),
                new UpdateSearchMessageHandler(),
                new UpdateCardMessageHandler(),
                new UpdateMatterMessageHandler(),
                new UpdatePersonMessageHandler(),
                new UpdateDocumentMessageHandler(),
                new UpdateCustomContainerMessageHandler(),
                new UpdateCustomPrecedentMessageHandler(),
                new UpdateStaffInfoMessageHandler(),
                new UpdateStaffSignatureMessageHandler(),
                new UpdateFirmInfoMessageHandler(),
                new AdminDataUpdateMessageHandler(),
                new ContentDatabaseMessageHandler(),
                new UpdateBranchInfoMessageHandler(),
                new UpdateProfilesMessageHandler(),
                new NewSubscriptionMessageHandler(),
                new RemoveSusbcriptionMessageHandler(),
                new UpdateTaskMessageHandler(),
                new UpdateAppointmentMessageHandler(),
                new UpdateDefinedTaskListMessageHandler(),
                new AccountingPreferencesUpdateMessageHandler(),
                new AccountingTaskCodeFeeMessageHandler(),
                new AccountingTaxCodeMessageHandler(),
                new NewClientComponentMessageHandler(),
                new UpdateMatterTypesMessageHandler(),
                new UpdateWordTemplateVersionListMessageHandler(),
                new InstanceRetiredMessageHandler(),
                new InstanceDeleteMessageHandler(),
                new UpdateDocListEntryMessageHandler(),
                new UpdateMatterDocFolderMessageHandler(),
                new UpdateLocalPrecedentChangeMessageHandler(),
                new RemoveFromDocListMessageHandler(),
                new AccountDisabledMessageHandler(),
                new RecurringMatterMessageHandler(),
                new MailingMessageHandler(),
                new BillingDescripitonMessageHandler(),
                new UpdateSpecialFeesMessageHandler(),
                new UpdateSuburbListMessageHandler(),
                new ReportingGroupListMessageHandler(),
                new BillingCategoryListMessageHandler(),
                new AccPreferencesMessageHandler(),

                new MatterStatusUpdatesMessageHandler(),
                new DocumentHardDeleteMessageHandler(),
                new OptionsXmlMessageHandler(),
                new LeapAppsSchemaMessageHandler(),
                new UpdateMattersAclMessageHandler()
            });
        }
    }
}
