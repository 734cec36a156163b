/*
 * HTTP message handler that adds a user-agent header to any outgoing request that lacks one, using
 * a string read from UserAgentHelper once, when the type is first used.
 */
using RenteFen.Client.Common.Utils;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace BrataNia.Client.Sync.Helper
{
    public class AddUserAgentHeaderHandler : DelegatingHandler
    {
        private static readonly string _userAgentString;

        /// <summary>
        /// Runs once per process, so every instance sends the same user-agent value.
        /// </summary>
        static AddUserAgentHeaderHandler()
        {
            _userAgentString = UserAgentHelper.CCUserAgentString;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            if (!request.Headers.Contains("user-agent"))
            {
                request.Headers.Add("user-agent", _userAgentString);
            }
            return await base.SendAsync(request, cancellationToken);
        }
    }
}
