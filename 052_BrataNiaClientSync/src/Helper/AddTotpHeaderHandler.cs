/*
 * HTTP message handler that stamps an outgoing request with a version header and the value
 * returned by the injected generator's GenerateTotp, then passes the request down the handler
 * chain.
 */
using RenteFen.Client.Common.Utils;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace BrataNia.Client.Sync.Helper
{
    public class AddTotpHeaderHandler : DelegatingHandler
    {
        private readonly ITotpGenerator _totpGenerator;
        public AddTotpHeaderHandler(ITotpGenerator totpGenerator)
        {
            _totpGenerator = totpGenerator;
        }

        protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // Both headers are added only when neither is present, so a request that already
            // carries one of them passes through untouched.
            if (!request.Headers.Contains("x-LEAPData-Version") && !request.Headers.Contains("x-LEAPData-Type"))
            {
                request.Headers.Add("x-LEAPData-Version", "1");
                request.Headers.Add("x-LEAPData-Type", _totpGenerator.GenerateTotp());
            }
            return await base.SendAsync(request, cancellationToken);
        }
    }
}
