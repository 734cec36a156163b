using System.Diagnostics;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using static ElriZa.Services.Contracts.Constants.Constants;

namespace ElriZa.Services
{
    public partial class TotpService
    {
        /// <summary>
        /// Asks the desktop program for the encoded secret over the pipe; its answer (same action,
        /// with payload.data) goes on to OnTotpSecretResponse.
        /// </summary>
        private void RequestTOTPSecret()
        {
            _totpSecretCompletionSource = new TaskCompletionSource<string>();
            _leapCommunicationService.MessageReceived -= OnTotpSecretMessage;
            _leapCommunicationService.MessageReceived += OnTotpSecretMessage;
            _leapCommunicationService.SendMessage(new JObject
            {
                { "source", PipeMessageSource },
                { "action", TotpSecretRequestAction },
                { "request", new JObject { { "processId", Process.GetCurrentProcess().Id } } }
            }.ToString());
        }

        /// <summary>
        /// The pipe carries every message from the desktop program: only the answer to the secret
        /// request is taken, once.
        /// </summary>
        private void OnTotpSecretMessage(object sender, string e)
        {
            JObject message;
            try
            {
                message = JObject.Parse(e);
            }
            catch (JsonReaderException)
            {
                return;
            }
            if ((string)message["action"] != TotpSecretRequestAction)
            {
                return;
            }
            _leapCommunicationService.MessageReceived -= OnTotpSecretMessage;
            OnTotpSecretResponse(sender, e);
        }
    }
}
