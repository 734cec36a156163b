/*
 * Keeps an IPC channel open to the sync side and passes each message it receives to the
 * notification dispatcher. A timer retries opening the channel after 2 seconds and then every 10
 * seconds; once a communicator exists, each tick returns at once. A service failed-to-start event
 * clears the communicator, so the next tick opens a new channel. A static lock guards every read
 * and write of _ipcCommunicator between the timer thread and the event handler.
 */
using System;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using NLog;
using RenteFen.Client.FrontView.Events;
using RenteFen.Client.FrontView.Views;
using RenteFen.Client.FrontView.Message;
using RenteFen.Client.IPC;
using RenteFen.Client.IPC.Message;
using System.IO;

namespace RenteFen.Client.FrontView.Util
{
    internal class CommunicationManager : IDisposable, IDomainEventHandler
    {
        private static readonly object SyncRoot = new object();
        private IIpcCommunicator _ipcCommunicator;
        private readonly INotificationDispatcher _dispatcher;
        private readonly NLog.Logger _log;
        private readonly Timer _timer;

        public CommunicationManager(INotificationIconView view)
            : this(view, null, null)
        {
        }

        public CommunicationManager(INotificationIconView view,
            IIpcCommunicator ipcCommunicator, INotificationDispatcher dispatcher)
        {
            _log = LogManager.GetLogger(typeof(CommunicationManager).Name);
            // Created before the try block, so retries are scheduled even if the rest of the setup
            // throws.
            _timer = new Timer(EnsureIpcChannel, null, TimeSpan.FromSeconds(2), TimeSpan.FromSeconds(10));
            try
            {
                _dispatcher = dispatcher ?? new NotifyViewNotificationDispatcher(view);

                // With no communicator passed in, one attempt is made right away instead of
                // waiting two seconds for the first timer tick.
                if (ipcCommunicator == null)
                {
                    EnsureIpcChannel(null);
                }
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
            DomainEvents.RegisterHandler(this);
        }

        private void EnsureIpcChannel(object state)
        {
            lock (SyncRoot)
            {
                // Returns while a channel exists, so repeated timer ticks do not open a second
                // one.
                if (_ipcCommunicator != null)
                    return;

                try
                {
                    _ipcCommunicator = IpcCommunicatorFactory.Open(@"Global\ElvoBexIPC", 0, 4960);
                    _ipcCommunicator.OnMessageReceived += ProcessMessage;
                    _ipcCommunicator.StartReader();
                }
                catch (FileNotFoundException)
                {
                    if (LogSettings.GetInstance().Mode == LogMode.Verbose)
                        _log.Info(@"MMF Global\ElvoBexIPC does not exist");
                }
                catch (Exception ex)
                {
                    _log.Error(ex);
                }
            }
        }

        private void ProcessMessage(object sender, MessageReceivedEventArgs e)
        {
            try
            {
                // Each message is UTF-8 JSON turned into an IpcMessage. A decode, parse or
                // dispatch error is logged and not thrown back to the communicator's event.
                var messageString = Encoding.UTF8.GetString(e.Data);
                var serializer = new JavaScriptSerializer();
                var ipcMessage = serializer.Deserialize<IpcMessage>(messageString);
                _dispatcher.Dispatch(ipcMessage);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        public void Dispose()
        {
            try
            {
                // Only the timer is disposed here, and any exception during disposal is ignored.
                if (_timer != null)
                {
                    _timer.Dispose();
                }
            }
            catch
            { }
        }

        public bool CanHandle<T>(T @event) where T : DomainEvent
        {
            return @event is LeapSyncServiceFailedToStartEvent;
        }

        /// <summary>
        /// Does not check the event type itself; CanHandle reports only failed-to-start events.
        /// Setting the field to null lets EnsureIpcChannel reopen on the next tick.
        /// </summary>
        public void Handle<T>(T @event) where T : DomainEvent
        {
            lock (SyncRoot)
            {
                _ipcCommunicator = null;
            }
        }
    }
}
