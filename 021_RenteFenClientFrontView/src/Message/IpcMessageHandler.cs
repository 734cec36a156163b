/*
 * Base class for IPC message handlers. Subclasses supply CanHandle and HandleMessage; the public
 * Handle wraps HandleMessage so that any exception is logged under a logger named after the
 * concrete type and never reaches the caller.
 */
using System;
using NLog;
using RenteFen.Client.FrontView.Views;
using RenteFen.Client.IPC.Message;

namespace RenteFen.Client.FrontView.Message
{
    abstract class IpcMessageHandler : IIpcMessageHandler
    {
        private readonly Logger _log;

        public abstract bool CanHandle(IpcMessage message);

        protected abstract void HandleMessage(IpcMessage message, INotificationIconView view);

        protected IpcMessageHandler()
        {
            _log = LogManager.GetLogger(GetType().Name);
        }

        public void Handle(IpcMessage message, INotificationIconView view)
        {
            try
            {
                HandleMessage(message, view);
            }
            catch (Exception err)
            {
                _log.Error(err);
            }
        }

        protected Logger Log => _log;
    }
}
