/*
 * Resolves Office add-in app ids by app name. It can list every whitelisted id, or pick the live
 * or test id of two named add-ins. Ids come from a JSON whitelist file when that file exists and
 * parses, and otherwise from the matter apps server's officeappids endpoint. The first source that
 * succeeds fills the _appIds cache, and later calls reuse it without reloading. The constructor
 * warms the cache by blocking on that lookup; if both sources fail, nothing is cached and each
 * later call tries both again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services
{
    public class DeveloperConsoleService : IDeveloperConsoleService
    {
        private const string CORTO_OFFICE_MATTERAI_APP_NAME = "Corto_Office_MatterAI";
        private const string CORTO_OFFICE_MATTERAI_TEST_APP_NAME = "Corto_Office_MatterAI_test";
        private const string NIGHTWING_APP_NAME = "LEAP_Addin_for_Word";
        private const string NIGHTWING_TEST_APP_NAME = "LEAP_Addin_for_Word_Test";
        /// <summary>
        /// Returned by GetNightwingAppId for a test lookup when the test app name is not in the
        /// map.
        /// </summary>
        private const string NIGHTWING_TEST_APP_ID = "00000000-0000-0000-0000-000000000000";
        private readonly ILogger _logger;
        private readonly string _matterAppsUrl;
        private readonly ITokenService _tokenService;
        private readonly string _officeAddinsWhitelistPath;
        /// <summary>
        /// Name-to-id cache; it is null until one source succeeds and is not cleared afterwards.
        /// </summary>
        private Dictionary<string, string> _appIds;

        public DeveloperConsoleService(
            IDnsConfigService dnsConfigService,
            ITokenService tokenService,
            ILeapPathService leapPathService)
        {
            _logger = LoggerFactory.Create<DeveloperConsoleService>();
            _matterAppsUrl = dnsConfigService.MatterAppsUrl;
            _tokenService = tokenService;
            _officeAddinsWhitelistPath = leapPathService.OfficeAddinsWhitelistPath;
            // Blocks the constructor until the first load attempt finishes; the returned map is
            // discarded and only the cache it fills matters.
            AsyncUtil.RunSync(async () => await GetAppIds());
        }

        public async Task<List<string>> GetWhitelistedOfficeAppIds()
        {
            // Returns only the ids, with no names; the list is empty when no source produced a
            // map.
            return (await GetAppIds())?.Select(x => x.Value).ToList() ?? new List<string>();
        }

        public async Task<string> GetCortoMatterAIAppId(bool isLive)
        {
            var matterAIAppName = isLive ? CORTO_OFFICE_MATTERAI_APP_NAME : CORTO_OFFICE_MATTERAI_TEST_APP_NAME;
            var appIds = await GetAppIds() ?? new Dictionary<string, string>();
            // Null when the name is absent or no ids could be loaded.
            return appIds.TryGetValue(matterAIAppName, out var matterAIAppId) ? matterAIAppId : null;
        }

        public async Task<string> GetNightwingAppId(bool isLive)
        {
            var matterAIAppName = isLive ? NIGHTWING_APP_NAME : NIGHTWING_TEST_APP_NAME;
            var appIds = await GetAppIds() ?? new Dictionary<string, string>();
            // A live lookup that misses returns null, while a test lookup that misses returns the
            // fixed test id, so test callers get a non-null value even when both sources failed.
            return appIds.TryGetValue(matterAIAppName, out var nightwingAppId) ? nightwingAppId :
                isLive ? null : NIGHTWING_TEST_APP_ID;
        }

        private async Task<Dictionary<string, string>> GetAppIds()
        {
            Dictionary<string, string> result = null;

            if (_appIds != null)
            {
                result = _appIds;
            }
            else
            {
                // The local file wins whenever it parses, even if the server holds different ids;
                // the server is asked only when the file is missing or fails to parse.
                var appIdsFromLocal = GetWhitelistedAppIdsFromLocal();
                if (appIdsFromLocal != null)
                {
                    _appIds = appIdsFromLocal.Distinct().ToDictionary(
                        appInfo => appInfo.Key,
                        appInfo => appInfo.Value);
                    result = _appIds;
                }
                else
                {
                    var appIdsFromServer = await GetWhitelistedAppIdsFromServer();
                    if (appIdsFromServer != null)
                    {
                        _appIds = appIdsFromServer.Distinct().ToDictionary(
                            appInfo => appInfo.Key,
                            appInfo => appInfo.Value);
                        result = _appIds;
                    }
                }
            }

            return result;
        }

        private Dictionary<string, string> GetWhitelistedAppIdsFromLocal()
        {
            Dictionary<string, string> result = null;

            try
            {
                if (File.Exists(_officeAddinsWhitelistPath))
                {
                    // Expects a JSON array of objects with appName and officeAppId. A duplicate or
                    // null appName makes ToDictionary throw, which is logged and yields null, so
                    // the server is tried next.
                    result = JArray.Parse(File.ReadAllText(_officeAddinsWhitelistPath))
                        .ToDictionary(
                            appInfo => appInfo.Value<string>("appName"),
                            appInfo => appInfo.Value<string>("officeAppId"));
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return result;
        }

        private async Task<Dictionary<string, string>> GetWhitelistedAppIdsFromServer()
        {
            Dictionary<string, string> result = null;

            try
            {
                // Slashes are trimmed from both ends of the base URL so exactly one '/' separates
                // it from the path, even when the configured base ends in '/'.
                var request = new HttpRequestMessage(HttpMethod.Get, _matterAppsUrl.Trim('/') + "/api/apps/officeappids");
                // Dereferences CurrentToken, so a null current token throws here and is logged by
                // the catch below.
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, _tokenService.CurrentToken.AuthToken, _tokenService);

                var httpClient = new HttpClient();
                var response = await httpClient.SendAsync(request);
                if (response.IsSuccessStatusCode)
                {
                    // A literal null body deserialises to null, and ToDictionary then throws;
                    // duplicate app names throw too. Both are caught below and give a null result.
                    result = JsonConvert.DeserializeObject<IEnumerable<OfficeAppInfo>>(
                        await response.Content.ReadAsStringAsync()).ToDictionary(
                            appInfo => appInfo.AppName,
                            appInfo => appInfo.OfficeAppId);
                }
                else
                {
                    // A non-success status is logged with the response attached and leaves the
                    // result null.
                    _logger.ForContext("Response", response, true)
                        .Error("Failed to get whitelisted Office app ids.");
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return result;
        }
    }
}
