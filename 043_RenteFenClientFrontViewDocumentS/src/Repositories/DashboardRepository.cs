/*
 * Retrieves dashboard document statistics from the docs REST API, following an asynchronous
 * request protocol. A 200 response carries the statistics, and a 202 carries an AsyncRequest whose
 * status decides the next step. While the status is Received or InProcess, the loop waits a minute
 * and asks again with its requestId; when it is Completed or absent, the loop sends a request
 * without one; any other status throws. Polling stops with a TimeoutException once 30 minutes have
 * passed since the call began.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using Leap.Common.ApiClient;
using Leap.Common.AsyncRequest.Models;
using Leap.Common.Dashboard.Models;
using Microsoft.Extensions.DependencyInjection;
using RenteFen.Client.Common.Errors;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Utils;
using RenteFen.Client.FrontView.DocumentStatistics.Configuration;
using AsyncRequest = RenteFen.Client.Common.Models.AsyncRequest;

namespace RenteFen.Client.FrontView.DocumentStatistics.Repositories {
  public class DashboardRepository : IDashboardRepository {
    /// <summary>
    /// Minutes; used only in the timeout message and matches the 30-minute deadline set in
    /// GetDocumentStatisticsAsync.
    /// </summary>
    private const int Timeout = 30;

    private readonly IHttpClientFactory _httpClientFactory;
    private readonly ITotpGenerator _totpGenerator;

    /// <summary>
    /// Builds a private service provider just to obtain an IHttpClientFactory.
    /// </summary>
    public DashboardRepository() {
      _httpClientFactory = new ServiceCollection()
        .AddHttpClient()
        .BuildServiceProvider()
        .GetRequiredService<IHttpClientFactory>();

      _totpGenerator = new TotpGenerator();
    }

    public async Task<DashboardDocumentStatistics> GetDocumentStatisticsAsync(Config config, CancellationToken cancellationToken) {
      var httpClient = _httpClientFactory.CreateClient();
      AsyncRequest asyncRequest = null;
      var expired = DateTime.Now.AddMinutes(30);
      do {
        Guid? requestId = null;
        switch (asyncRequest?.ProcessStatus) {
          case null:
          case AsyncRequestProcessStatus.Completed:
            break;
          case AsyncRequestProcessStatus.InProcess:
          case AsyncRequestProcessStatus.Received:
            requestId = asyncRequest.RequestId;
            await Task.Delay(TimeSpan.FromMinutes(1), cancellationToken);
            break;
          default:
            throw new AsyncRequestProcessException($"Fail to get document summaries. Process status: {asyncRequest.ProcessStatus}");
        }

        var lastLogin = await config.GetLastLoginAsync(cancellationToken);
        var restApiServerUrl = await config.GetDocsRestApiServiceUrlAsync(cancellationToken);
        // Headers are rebuilt on every pass because Config rechecks the login each time and a new
        // TOTP value is generated per request.
        httpClient.DefaultRequestHeaders.Clear();
        httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", lastLogin.AuthInfo.Token);
        httpClient.DefaultRequestHeaders.Add("user-agent", UserAgentHelper.SystrayUserAgentString);
        httpClient.DefaultRequestHeaders.Add("x-LEAPData-Version", "1");
        httpClient.DefaultRequestHeaders.Add("x-LEAPData-Type", _totpGenerator.GenerateTotp());
        // When requestId is null, the interpolation leaves the query value empty.
        var response = await httpClient.GetAsync($"{restApiServerUrl}/api/v1/dashboard/{lastLogin.FirmId}/documents?requestId={requestId}", cancellationToken);
        switch (response.StatusCode) {
          case HttpStatusCode.OK:
            return await response.Content.DeserializeAsync<DashboardDocumentStatistics>(cancellationToken);
          case HttpStatusCode.Accepted:
            asyncRequest = await response.Content.DeserializeAsync<AsyncRequest>(cancellationToken);
            break;
          default:
            // If this call returns without throwing, the loop repeats with asyncRequest unchanged.
            await response.EnsureSuccessStatusCodeAsync(cancellationToken);
            break;
        }
      } while (DateTime.Now < expired);

      throw new TimeoutException($"It takes longer than {Timeout} minutes to get document summaries.");
    }
  }
}
