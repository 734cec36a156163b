/*
 * Sends a calc request through message files and waits for the matching reply. The request is
 * serialized to JSON and handed to the sender under its request id. The listener is then polled
 * for a message with that id, and the reply's Result text is turned into T. Sender and listener
 * must agree on that id for a reply to be found.
 */
using ElriZa.LocalCalc.Contracts;
using ElriZa.LocalCalc.Model;
using Newtonsoft.Json;
using Polly;
using System;
using System.Threading.Tasks;
using System.Timers;

namespace ElriZa.LocalCalc
{
    public class FileCalcServiceCommunicator : ICalcServiceCommunicator
    {
        private IMessageSender _messageSender;
        private IMessageListener _messageListener;

        public FileCalcServiceCommunicator(IMessageListener messageListener, IMessageSender messageSender)
        {
            this._messageSender = messageSender;
            this._messageListener = messageListener;
        }

        /// <summary>
        /// With an empty name, Resolve returns this communicator only when no pipe name is
        /// requested.
        /// </summary>
        public string CalcServiceName => "";

        public ServiceType ServiceType => ServiceType.FileBased;

        public string EngineServiceName { get; set; }

        public async Task<T> SendCalcRequest<T>(CalcRequest request)
        {
            var message = JsonConvert.SerializeObject(request);

            _messageSender.Send(request.Headers.RequestId, message);

            var returnMessage = "";

            // Polls up to 51 times (one try plus 50 retries) with 200 ms between, about 10 seconds
            // of waiting in all. The loop stops as soon as a message is available, and the message
            // is read within that same attempt.
            Policy
                .HandleResult<bool>(isAvailable => !isAvailable)
                .WaitAndRetry(50, retryAttempt => TimeSpan.FromMilliseconds(200))
                .Execute(() =>
                {
                    bool isMsgAvailable = _messageListener.IsMessageAvailable(request.Headers.RequestId);
                    if (isMsgAvailable)
                    {
                        returnMessage = _messageListener.GetMessage(request.Headers.RequestId);
                    }
                    return isMsgAvailable;
                });

            var calcResponse = JsonConvert.DeserializeObject<CalcResponse>(returnMessage);

            // Result is first parsed as JSON into T. If that throws, as with plain text hello for
            // T string, Convert.ChangeType converts the raw text instead.
            try
            {
                return JsonConvert.DeserializeObject<T>(calcResponse.Result);
            }
            catch (Exception)
            {
                return (T)Convert.ChangeType(calcResponse.Result, typeof(T));
            }
        }
    }
}
