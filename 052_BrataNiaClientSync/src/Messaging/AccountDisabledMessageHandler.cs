/*
 * Reacts to an account-disabled message by raising a LicenseExpiredEvent. No field of the message
 * is read, and subscribers to that event decide what follows.
 */
using Leap.SyncMessage.Common.Models;
using Leap.SyncMessage.Common.Models.Read;
using BrataNia.Client.Sync.Events;

namespace BrataNia.Client.Sync.Messaging
{
    class AccountDisabledMessageHandler : IMessageHandler
    {
        #region Implementation of IMessageHandler

        public bool CanHandle(MessageType messageType)
        {
            return messageType == MessageType.AccountDisabled;
        }

        public void Handle(Message message)
        {
            DomainEvents.RaiseEvent(new LicenseExpiredEvent());
        }
        #endregion
    }
}
