/*
 * A message that carries only the base action and fixed namespace, with no fields of its own.
 */
using Newtonsoft.Json;

namespace BrataNia.Client.Sync.LeapMessages
{
    public class RefreshTokenRequest : BaseMessage
    {
        public RefreshTokenRequest()
        {
        }
    }
}
