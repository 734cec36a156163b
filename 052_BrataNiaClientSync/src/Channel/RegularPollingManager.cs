/*
 * Timer-driven poller. Once started, it fetches pending sync messages for the current instance
 * every three minutes, in batches of up to ten, and passes each message to the queue and the
 * dispatcher. A poll runs only while domain events leave _enabled true, the manager is started,
 * and the network manager reports a connection. It is a lazy singleton: the constructor wires the
 * timer and the event handlers, but the timer stays idle until Start.
 */
using System;
using System.ServiceModel;
using System.Threading;
using Leap.SyncMessage.Client;
using Leap.SyncMessage.Common.Models.Read;
using log4net;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Messaging;
using BrataNia.Client.Sync.Configuration;

namespace BrataNia.Client.Sync.Channel
{
    internal class RegularPollingManager : IPollingManager
    {
        private const int SyncMessageBatchSize = 10;

        private static readonly Lazy<RegularPollingManager> Instance =
                        new Lazy<RegularPollingManager>(() => new RegularPollingManager());
        private readonly Timer _timer;
        private readonly ILog _log;
        private readonly ISyncMessageDispatcher _syncManager;
        private readonly ISyncMessageQueue _messageQueue;
        private readonly ISyncMessageReadClient _syncMessageReadClient;
        private bool _isNetworkAvailable;
        public static IPollingManager GetInstance()
        {
            return Instance.Value;
        }

        private RegularPollingManager()
        {
            // This Timer constructor sets an infinite due time, so the callback never fires before
            // Start calls Change.
            _timer = new Timer(o =>
            {
                PollMessages();
            });
            _log = LogManager.GetLogger("RegularPollingManager");
            _syncManager = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageDispatcher>();
            _messageQueue = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageQueue>();
            _syncMessageReadClient = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageReadClient>();
            // Initial network state; the event handlers update it, and each poll overwrites it
            // with a fresh IsNetworkAvailable result.
            _isNetworkAvailable = new NetworkManager().IsNetworkAvailable();

            RegisterDomainEvents();
            
        }
        
        private void RegisterDomainEvents()
        {
            DomainEvents.Subscribe<EnablePollingEvent>(OnEnablePolling);
            DomainEvents.Subscribe<DisablePollingEvent>(OnDisablePolling);
            DomainEvents.Subscribe<StartFullUpdateEvent>(OnStartFullUpdate);
            DomainEvents.Subscribe<FinishedFullUpdateEvent>(OnFinishFullUpdate);
            DomainEvents.Subscribe<NetworkAvailableEvent>(OnNetworkAvailable);
            DomainEvents.Subscribe<NetworkUnavailableEvent>(OnNetworkUnavailable);
        }

        private void OnNetworkAvailable(NetworkAvailableEvent e)
        {
            _isNetworkAvailable = true;
            _log.Info("RegularePollingManager received network available event ");
        }

        private void OnNetworkUnavailable(NetworkUnavailableEvent e)
        {
            _isNetworkAvailable = false;
            _log.Info("RegularePollingManager received network unavailable event ");
        }

        private void OnStartFullUpdate(StartFullUpdateEvent e)
        {
            _log.Debug("system doing fullupdate. regular polling paused.");
            // The full-update events and the enable and disable events all write the same flag, so
            // whichever event comes last decides whether polling runs.
            _enabled = false;
        }

        private void OnFinishFullUpdate(FinishedFullUpdateEvent e)
        {
            _log.Debug("system finished fullupdate. regular polling resumed.");
            _enabled = true;
        }

        private void OnEnablePolling(EnablePollingEvent @event)
        {
            _log.Info("regular polling enabled.");
            _enabled = true;
        }

        private void OnDisablePolling(DisablePollingEvent @event)
        {
            _log.Info("regular polling disabled.");
            _enabled = false;
        }

        /// <summary>
        /// Volatile because the timer callback reads these flags on a thread-pool thread while
        /// Start, Stop and the event handlers write them from other threads.
        /// </summary>
        private volatile bool _enabled = true;

        /// <summary>
        /// Set by Stop, so a poll that is already running ends its loop before the next batch.
        /// </summary>
        private volatile bool _stopped = true;

        public void Start()
        {
            // The first poll comes after 500 ms, then every 3 minutes until Stop.
            _timer.Change(TimeSpan.FromMilliseconds(500), TimeSpan.FromMinutes(3));
            _stopped = false;
            _log.Info("regular polling started.");
        }

        public void Stop()
        {
            // An infinite due time halts the timer without firing another callback.
            _timer.Change(Timeout.Infinite, Timeout.Infinite);
            _stopped = true;
            _log.Info("regular polling stopped.");
        }

        public bool IsEnabled
        {
            get
            {
                return _enabled;
            }
        }
        /// <summary>
        /// Field initializers run before the constructor body, so this is set before the timer can
        /// call PollMessages.
        /// </summary>
        private readonly INetworkManager _networkManager = new NetworkManager();

        /// <summary>
        /// Runs on each tick and returns early when disabled or offline. Otherwise it holds the
        /// dispatcher's SyncLock, which also serializes overlapping ticks, and fetches batches
        /// until one is empty or holds fewer than ten messages. Exceptions are logged and
        /// swallowed, so the timer keeps ticking.
        /// </summary>
        private void PollMessages()
        {
            _log.Info(" polling enabled: " + _enabled);
            if (!_enabled) return;

            // The live check replaces whatever the network events last set, so this poll follows
            // the current connection state.
            _isNetworkAvailable = _networkManager.IsNetworkAvailable();
            if (!_isNetworkAvailable)
            {
                return;
            }

            try
            {
                _log.Debug("time to do regular polling");

                if (!IsEnabled)
                {
                    _log.Debug("polling not enabled");
                    return;
                }

                lock (_syncManager.SyncLock)
                {
                    // _isNetworkAvailable is not re-read inside the loop, so only a network event
                    // changes it mid-poll; Stop or a disable event ends the loop before the next
                    // batch.
                    while (_enabled && !_stopped && _isNetworkAvailable == true)
                    {
                        _log.Info("IsNetworkUp : " + _isNetworkAvailable);
                        var instanceMessages = _syncMessageReadClient.GetInstanceMessagesAsync(
                            ContextManager.CurrentContext.Token.InstanceId,
                            SyncMessageBatchSize, CancellationToken.None).GetAwaiter().GetResult();
                        
                        if (instanceMessages == null || instanceMessages.Count == 0)
                        {
                            _log.Debug("no more messages");
                            break;
                        }

                        _log.Debug("number of message " + instanceMessages.Count + " received in regular polling");

                        foreach (Message message in instanceMessages)
                        {
                            // The message is queued first, which yields the sequence-tagged
                            // message, then deleted on the server, then dispatched; the
                            // long-polling manager uses the same order.
                            var messageWithSequenceTag = _messageQueue.Put(message);
                            _syncManager.DeleteMessage(message.MessageId);
                            _syncManager.Dispatch(messageWithSequenceTag);
                        }

                        // Example: 25 pending messages arrive as 10, 10 and 5, and the short batch
                        // ends the loop without a fourth request.
                        if (instanceMessages.Count < SyncMessageBatchSize)
                        {
                            break;
                        }
                    }
                }
            }
            catch (CommunicationException cex)
            {
                _log.Error(cex);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }
    }
}
