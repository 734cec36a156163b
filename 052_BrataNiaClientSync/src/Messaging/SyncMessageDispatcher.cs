/*
 * Dispatches one queued sync message at a time while holding the queue's lock. It runs the first
 * matching handler inside a Polly retry policy and surrounds that work with start and finish IPC
 * notifications. It then removes the message from the queue on success or moves it to the
 * dead-message queue. Handlers come from the factory at construction, while the read client and
 * queue come from the object builder. DeleteMessage separately acknowledges a message id through
 * the read client.
 */
using MessageType = RenteFen.Client.IPC.Message.IpcMessageType;
namespace BrataNia.Client.Sync.Messaging
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Threading;
    using Leap.SyncMessage.Client;
    using Leap.SyncMessage.Common.Models.Read;
    using log4net;
    using Model;
    using RenteFen.Client.IPC.Message;
    using BrataNia.Client.Sync.Configuration;
    using BrataNia.Client.Sync.Helper;
    using BrataNia.Client.Sync.Services;
    using Polly;
    using ServiceStack.Text;
    using ServiceStack;
    using Channel;

    public class SyncMessageDispatcher : ISyncMessageDispatcher
    {
        private readonly IEnumerable<IMessageHandler> _handlers;
        private readonly ISyncMessageReadClient _syncMessageReadClient;
        private readonly ISyncMessageQueue _queue;
        public SyncMessageDispatcher(IMessageHandlerFactory handlerFactory)
            : this(handlerFactory, null)
        {
        }

        public SyncMessageDispatcher(IMessageHandlerFactory factory, ISyncCommandService commandService)
        {
            _syncMessageReadClient = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageReadClient>();
            _queue = ObjectBuilderFactory.Instance().GetBuilder().Get<ISyncMessageQueue>();
            _handlers = factory.CreateMessageHandlers();
        }

        private static readonly object syncRoot = new Object();

        /// <summary>
        /// This exposes a static object shared by all dispatcher instances; Dispatch itself locks
        /// the queue's SyncRoot, not this object.
        /// </summary>
        public object SyncLock => syncRoot;

        private readonly ILog _log = LogManager.GetLogger("SynchronizationManager");

        public void Dispatch(MessageWithSequenceTag m)
        {
            int retryCount;
            bool success;

            // The queue's lock is held for the whole dispatch, including retry waits, so other
            // code locking the same root waits until the message is removed or dead-lettered.
            lock (_queue.SyncRoot)
            {
                // These are reset on every call; the retry callback below increments retryCount
                // through its closure.
                success = false;
                retryCount = 0;
                try
                {
                    // The delay for attempt n is 2^(n-1) seconds while n is below 7, giving 1, 2,
                    // 4, 8, 16 and 32 seconds, then 60 seconds for each later attempt. The count
                    // is int.MaxValue, so in practice only cancellation ends the loop.
                    var retryPolicy = Policy
                        .Handle<System.ServiceModel.EndpointNotFoundException>()
                        .Or<System.ServiceModel.ServerTooBusyException>()
                        .Or<Exception>()
                        .WaitAndRetry(int.MaxValue, attempt =>
                            TimeSpan.FromSeconds(attempt < 7 ? Math.Pow(2, attempt - 1) : 60), (exception, delay, attempt, ctx) =>
                            {
                                // Endpoint-not-found and server-too-busy failures are only logged
                                // and don't count toward retryCount, so they keep retrying on the
                                // schedule above.
                                if (exception is System.ServiceModel.EndpointNotFoundException)
                                {
                                    _log.Error($"service endpoint not found, retry in {delay.TotalSeconds}s");
                                }
                                else if (exception is System.ServiceModel.ServerTooBusyException)
                                {
                                    _log.Error($"server too busy, retry in {delay.TotalSeconds}s");
                                }
                                else
                                {
                                    _log.Error(
                                        $"Attempt {attempt} failed ({3 - attempt + 1} remaining), retry in {delay.TotalSeconds}s",
                                        exception);

                                    // Any other exception is counted. At the third one, the
                                    // CancellationTokenSource stored in the context is cancelled,
                                    // which makes Polly's wait throw OperationCanceledException.
                                    // For example, failures with a wait of 1 s and then 2 s,
                                    // followed by a third failure, end the loop.
                                    retryCount++;
                                    if (retryCount >= 3)
                                        (ctx["CancellationTokenSource"] as CancellationTokenSource)?.Cancel();
                                }
                            });

                    // The token source travels in the Polly Context under the key the callback
                    // reads back, and its token is passed to Execute.
                    var context = new Context("RetryContext");
                    var tokenSource = new CancellationTokenSource();
                    context.Add("CancellationTokenSource", tokenSource);

                    retryPolicy.Execute((ctx, ct) =>
                    {
                        _log.Debug($"About to send start sync notification for message: {m.Message.ToJson()}");
                        // A start notification is sent on every attempt, retries included, while
                        // the finish notification is sent only once, from the finally block.
                        SendSyncNotificationMessage(m.Message.MessageId.ToString(), ActionStatus.Start);

                        DoDispatch(m.Message);
                        // This is set only after DoDispatch returns, so an attempt that throws
                        // leaves it false.
                        success = true;
                    }, context, tokenSource.Token);
                }
                catch (OperationCanceledException)
                {
                    _log.Error($"Giving up on message: {m.Message.MessageId}");
                }
                finally
                {
                    _log.Debug($"About to send finish sync notification for message: {m.Message.MessageId}");
                    // The finish notification is sent whether the message was handled or given up
                    // on.
                    SendSyncNotificationMessage(m.Message.MessageId.ToString(), ActionStatus.Over);
                }

                // Reached when Execute returns or when the policy gives up by cancellation; in the
                // latter case success stays false and the message goes to the dead queue.
                if (success)
                {
                    _queue.Remove(m);
                }
                else
                {
                    _queue.MoveToDeadMessageQueue(m);
                }
            }
        }

        /// <summary>
        /// Builds an IPC action message with local time, message id and status. Send errors are
        /// logged and swallowed, so a notification failure never triggers a retry or
        /// dead-lettering.
        /// </summary>
        private void SendSyncNotificationMessage(string messageId, ActionStatus status)
        {
            try
            {
                var ipcMessage = new IpcMessage(MessageType.SyncActionMessage,
                    new ActionMessage() {ActionTime = DateTime.Now, MessageId = messageId, Status = status});
                IpcMessageChannel.GetInstance().Send(ipcMessage);
            }
            catch (Exception e)
            {
                _log.Error(e);
            }
        }

        private void DoDispatch(Message message)
        {
            // The first handler whose CanHandle matches wins, so the order the factory returns
            // handlers in decides ties.
            var handler =
                _handlers.FirstOrDefault(h => h.CanHandle(message.MessageType));

            var currentInstanceId = ContextManager.CurrentContext.Token.InstanceId;
            // A message for another instance is logged and dropped. Because DoDispatch still
            // returns normally, Dispatch counts it as success and removes it from the queue; a
            // message with no handler is treated the same way.
            if (message.InstanceId != currentInstanceId)
            {
                _log.Error($"message for instance '{message.InstanceId}' dispatched to wrong instance '{currentInstanceId}' ");
                return;
            }

            if (handler != null)
            {
                 handler.Handle(message);
            }
            else
            {
                _log.Error("no handler registered for message type " + message.MessageType);
            }
        }

      
        /// <summary>
        /// Blocks on AckAsync until it completes. Errors are logged, not rethrown, so the caller
        /// can't tell whether the acknowledgement succeeded.
        /// </summary>
        public void DeleteMessage(Guid messageId)
        {
            try
            {
                _syncMessageReadClient.AckAsync(messageId, CancellationToken.None).GetAwaiter().GetResult();
            }
            catch (Exception e)
            {
                _log.Error(e);
            }
        }
    }
}
