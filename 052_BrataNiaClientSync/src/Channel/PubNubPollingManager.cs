/*
 * Long-polling manager. It subscribes to a PubNub channel named from the current FirmId. When a
 * channel message targets this instance, or names no instance, it pulls pending sync messages from
 * the server in batches and hands each one to the queue and the dispatcher. Domain events flip
 * _enabled, and Start and Stop flip _stopped; a message is acted on only when the manager is both
 * enabled and started. Start also schedules a delayed check that resubscribes if this client's
 * Uuid is not among the channel occupants.
 */
using log4net;
using Leap.SyncMessage.Client;
using Leap.SyncMessage.Common.Models.Read;
using Newtonsoft.Json;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Messaging;
using PubnubApi;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.ServiceModel;
using System.Threading;

namespace BrataNia.Client.Sync.Channel
{
    internal class PubNubPollingManager : IPollingManager
    {
        private const string PUBNUB_SUBSCRIBEKEY = "YOUR_PUBNUB_SUBSCRIBE_KEY";

        /// <summary>
        /// Appended to the FirmId text and upper-cased to form the channel name; a FirmId whose
        /// text is ab gives AB_DOCS.
        /// </summary>
        private const string CHANNELSUFFIX = "_DOCS";

        /// <summary>
        /// Maximum number of messages requested per fetch; a batch smaller than this ends the fetch
        /// loop.
        /// </summary>
        private const int SyncMessageBatchSize = 10;

        private readonly ILog _log;
        private readonly Pubnub _pubnub;

        private readonly ISyncMessageDispatcher _syncMessageDispatcher;
        private readonly ISyncMessageQueue _syncMessageQueue;
        private readonly ISyncMessageReadClient _syncMessageReadClient;

        /// <summary>
        /// The pending subscription check; Start cancels any earlier one before scheduling a new
        /// one, and Stop cancels it.
        /// </summary>
        private DelayedTask _ensureSuccessChannelSubscriptionTask;

        private bool _enabled = true;
        /// <summary>
        /// Starts true, so incoming messages and subscription checks are ignored until Start
        /// succeeds.
        /// </summary>
        private bool _stopped = true;

        private static readonly Lazy<IPollingManager> _instance =
                        new Lazy<IPollingManager>(() => new PubNubPollingManager());

        private PubNubPollingManager()
        {
            _log = LogManager.GetLogger("PubNubPollingManager");

            // The Uuid is a fresh GUID for each process, and EnsureSuccessChannelSubscription
            // looks for exactly this value among the channel occupants; LINEAR sets how the client
            // retries a lost connection.
            _pubnub = new Pubnub(new PNConfiguration()
            {
                SubscribeKey = PUBNUB_SUBSCRIBEKEY,
                ReconnectionPolicy = PNReconnectionPolicy.LINEAR,
                PresenceTimeout = 0,
                Uuid = Guid.NewGuid().ToString()
            });
            // The listener is registered in the constructor, before Start can call Subscribe, so
            // channel messages always have a callback.
            _pubnub.AddListener(new SubscribeCallbackExt(PubnubMessageCallback, PubnubPresenceCallback, PubnubStatusCallback));

            _syncMessageDispatcher = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageDispatcher>();
            _syncMessageQueue = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageQueue>();
            _syncMessageReadClient = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageReadClient>();

            SubscribeDomainEvents();
        }

        public static IPollingManager GetInstance()
        {
            return _instance.Value;
        }

        /// <summary>
        /// Asks PubNub HereNow whether this client's Uuid occupies the firm channel, and subscribes
        /// again if it does not. Does nothing when no FirmId is set or the manager is stopped;
        /// errors are only logged.
        /// </summary>
        private void EnsureSuccessChannelSubscription()
        {
            try
            {
                var firmid = ContextManager.CurrentContext.FirmId;
                if (!firmid.HasValue || _stopped)
                {
                    return;
                }

                // Built the same way as in Start, so the check targets the channel that Start
                // subscribed to.
                var channel = (firmid.ToString() + CHANNELSUFFIX).ToUpper();
                _pubnub.HereNow()
                    .Channels(new[] { channel })
                    .IncludeUUIDs(true)
                     .Async(new PNHereNowResultEx((result, status) =>
                     {
                         if (status.Error)
                         {
                             _log.Error(status.ErrorData);
                         }
                         else if (ContextManager.CurrentContext.FirmId == firmid 
                                  && !_stopped && result.Channels != null && result.Channels.ContainsKey(channel))
                         {
                             // Finding our Uuid among the occupants means the subscription is
                             // live; a null occupant list or a missing Uuid leads to a fresh
                             // Subscribe.
                             if(result.Channels[channel].Occupants != null 
                                 && result.Channels[channel].Occupants.Any(o => o.Uuid == _pubnub.PNConfig.Uuid))
                             {
                                 return;
                             }
                             _log.Info($"Uuid {_pubnub.PNConfig.Uuid} is not subscribed to the channel {channel}. Try subscribing now.");
                             _pubnub.Subscribe<string>().Channels(new[] { channel }).Execute();
                         }
                     }));
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        public void Start()
        {
            // Without a FirmId, Start logs an error and returns with _stopped still true, so the
            // manager stays inert.
            var firmId = ContextManager.CurrentContext.FirmId;
            if (!firmId.HasValue)
            {
                _log.Error("Could not start long polling. There is no FirmId in the current context.");
                return;
            }
            _stopped = false;
            var channel = firmId.ToString() + CHANNELSUFFIX;
            _pubnub.Subscribe<string>().Channels(new[] { channel.ToUpper() }).Execute();
            _log.Info("Long polling started.");

            // Cancelling first means repeated Start calls leave only one pending check; the new
            // check is due after Constants.TEN_MINUTE_IN_SECONDS.
            _ensureSuccessChannelSubscriptionTask?.Cancel();
            _ensureSuccessChannelSubscriptionTask = new DelayedTask(EnsureSuccessChannelSubscription, Constants.TEN_MINUTE_IN_SECONDS);
        }

        public void Stop()
        {
            // _stopped is set before unsubscribing, so a callback still running sees it and ends
            // its fetch loop before the next batch.
            _stopped = true;
            _pubnub.UnsubscribeAll<string>();
            _log.Info("Long polling stopped.");

            _ensureSuccessChannelSubscriptionTask?.Cancel();
        }

        public bool IsEnabled
        {
            get
            {
                return _enabled;
            }
        }

        private void SubscribeDomainEvents()
        {
            DomainEvents.Subscribe<EnablePollingEvent>(OnEnablePolling);
            DomainEvents.Subscribe<DisablePollingEvent>(OnDisablePolling);
            DomainEvents.Subscribe<StartFullUpdateEvent>(OnStartFullUpdate);
            DomainEvents.Subscribe<FinishedFullUpdateEvent>(OnFinishedFullUpdate);
        }

        private void OnEnablePolling(EnablePollingEvent e)
        {
            _enabled = true;
            _log.Info("Polling is enabled.");
        }

        private void OnDisablePolling(DisablePollingEvent e)
        {
            _enabled = false;
            _log.Info("Polling is disabled.");
        }

        /// <summary>
        /// A full update clears the same flag as DisablePollingEvent, and FinishedFullUpdateEvent
        /// sets it again, even if polling had been disabled separately beforehand.
        /// </summary>
        private void OnStartFullUpdate(StartFullUpdateEvent e)
        {
            _enabled = false;
            _log.Info("System doing full update. Long polling disabled.");
        }

        private void OnFinishedFullUpdate(FinishedFullUpdateEvent e)
        {
            _enabled = true;
            _log.Info("System finished full update. Long polling enabled.");
        }

        /// <summary>
        /// Handles one PubNub message, which is ignored unless the manager is enabled and started.
        /// The payload must be a JSON string carrying InstanceIds. An empty list targets every
        /// instance of the firm; otherwise the current instance id must appear in the list. Any
        /// failure is logged and swallowed.
        /// </summary>
        private void PubnubMessageCallback(Pubnub pubnub, PNMessageResult<object> messageResult)
        {
            if (!_enabled || _stopped)
            {
                _log.Debug("Polling disabled/stopped. Ignoring the message.");
                return;
            }
            try
            {
                // The subscription is typed as string, so a payload that is not a string counts as
                // a format error and is dropped.
                var pubnubMessage = messageResult.Message as string;
                if (pubnubMessage == null)
                {
                    _log.Error(string.Format("PubNub message is not in expected format: {0}", messageResult.Message));
                    return;
                }
                _log.Debug(string.Format("PubNub message received: {0}", pubnubMessage));
                var pubnubMessageBody = JsonConvert.DeserializeObject<PubNubMessageBody>(pubnubMessage);
                if (pubnubMessageBody == null)
                {
                    _log.Error("Invalid PubNub message received: " + pubnubMessage);
                    return;
                }
                var instanceId = ContextManager.CurrentContext.Token.InstanceId;
                if (pubnubMessageBody.InstanceIds.Any() &&
                    !pubnubMessageBody.InstanceIds.Contains(instanceId))
                {
                    _log.Debug("The PubNub message was not for this instance. Ignoring the message.");
                    return;
                }
                if (pubnubMessageBody.InstanceIds.Any())
                {
                    _log.Debug("The PubNub message was for this instance. Let's go grab the sync messages from the server.");
                }
                else
                {
                    _log.Debug("The PubNub message was for all of this firm's instances. Let's go grab the sync messages from the server.");
                }
                try
                {
                    // Holding the dispatcher's SyncLock serializes this fetch with
                    // RegularPollingManager.PollMessages, which locks the SyncLock of the
                    // dispatcher it resolves from the same builder.
                    lock (_syncMessageDispatcher.SyncLock)
                    {
                        // The flags and the network are rechecked before each batch, so Stop, a
                        // disable event or a lost network ends the loop between batches. Example:
                        // 23 pending messages arrive as 10, 10 and 3, and the short third batch
                        // ends the loop. With exactly 20 pending, a third fetch comes back empty
                        // and ends it.
                        while (_enabled && !_stopped && NetworkInterface.GetIsNetworkAvailable())
                        {
                            // The async call is blocked on, so the thread running the PubNub
                            // callback waits here, inside the lock, for every batch.
                            var instanceMessages = _syncMessageReadClient.GetInstanceMessagesAsync(
                                ContextManager.CurrentContext.Token.InstanceId,
                                SyncMessageBatchSize, CancellationToken.None).GetAwaiter().GetResult();

                            if (instanceMessages == null || instanceMessages.Count == 0)
                            {
                                _log.Debug("No more messages");
                                break;
                            }

                            _log.Debug(instanceMessages.Count + " messages received in long polling");

                            foreach (Message message in instanceMessages)
                            {
                                // Each message is put on the local queue, which returns it with a
                                // sequence tag, before it is deleted on the server and dispatched.
                                var messageWithSequenceTag = _syncMessageQueue.Put(message);
                                _syncMessageDispatcher.DeleteMessage(message.MessageId);
                                _syncMessageDispatcher.Dispatch(messageWithSequenceTag);
                            }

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
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        private void PubnubStatusCallback(Pubnub pubnub, PNStatus status)
        {
            _log.Debug(string.Format("PubNub status - Operation: {0}, Status Code: {1}, UUID: {2}",
                status.Operation, status.StatusCode, status.Uuid));
        }

        private void PubnubPresenceCallback(Pubnub pubnub, PNPresenceEventResult presenceEventResult)
        {

        }

        private class PubNubMessageBody
        {
            public IEnumerable<Guid> InstanceIds { get; set; }
        }
    }
}
