/*
 * Lazily fetches and caches three settings the statistics view needs: the last login session, the
 * application name and the docs REST API base URL. Each getter returns its cached value while it
 * is still usable. Otherwise it reads the source again inside a Retry and stores the result for
 * later calls. A Config instance is the unit of caching, so replacing it forces every value to be
 * read afresh.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using RenteFen.Client.Common.Errors;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Session;
using RenteFen.Client.Common.Utils;

namespace RenteFen.Client.FrontView.DocumentStatistics.Configuration {
  public class Config {
    private LogOnSessionWithAuthInfo _lastLogin;
    private string _applicationName;
    private string _docsRestApiServiceUrl;

    public async Task<LogOnSessionWithAuthInfo> GetLastLoginAsync(CancellationToken cancellationToken) {
      // The cached session is reused only while it exists, carries AuthInfo whose UserId matches
      // the session's, and IsExpiring(1) is false; any failed check rereads the session.
      if (_lastLogin is null || _lastLogin.AuthInfo is null || _lastLogin.UserId != _lastLogin.AuthInfo.UserId || _lastLogin.AuthInfo.IsExpiring(1)) {
        var lastLogin = await new Retry(5, TimeSpan.FromMinutes(1)).DoAsync<LogOnSessionWithAuthInfo, Exception>(() => {
          var value = new SessionTracker(ElvoBexHelper.ElvoBexNetClientDataFolder).GetSession();
          if (value is null || value.AuthInfo is null || value.UserId != value.AuthInfo.UserId || value.AuthInfo.IsExpiring(1)) {
            // Throwing here, rather than returning null, tells the Retry helper that this attempt
            // found no usable session.
            throw new UserDataNotFoundException("lastLogin");
          }

          return value;
        }, cancellationToken);

        _lastLogin = lastLogin;
      }

      return _lastLogin;
    }

    public async Task<string> GetApplicationNameAsync(CancellationToken cancellationToken) {
      // Whitespace-only counts as not yet cached.
      if (string.IsNullOrWhiteSpace(_applicationName)) {
        var applicationName = await new Retry(5, TimeSpan.FromMilliseconds(500)).DoAsync<string, Exception>(() => {
          var value = ElvoBexHelper.ApplicationName;
          if (string.IsNullOrWhiteSpace(value)) {
            throw new AppConfigNotFoundException("applicationName");
          }

          return value;
        }, cancellationToken);

        _applicationName = applicationName;
      }

      return _applicationName;
    }

    public async Task<string> GetDocsRestApiServiceUrlAsync(CancellationToken cancellationToken) {
      if (string.IsNullOrWhiteSpace(_docsRestApiServiceUrl)) {
        var docsRestApiServiceUrl = await new Retry(5, TimeSpan.FromMilliseconds(500)).DoAsync<string, Exception>(() => {
          var value = ElvoBexHelper.DnsEnvironment.DocsRestApiServiceUrl;
          if (string.IsNullOrWhiteSpace(value)) {
            throw new AppConfigNotFoundException("docsRestApiServiceUrl");
          }

          return value;
        }, cancellationToken);

        _docsRestApiServiceUrl = docsRestApiServiceUrl;
      }

      return _docsRestApiServiceUrl;
    }
  }
}
