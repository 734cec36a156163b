/*
 * Asks the calculation API over HTTP POST for the JS paths of merge fields, either one field at a
 * time or as a batch. Each call builds its URL from the configured calc API base, applies the
 * default headers for the caller's access token, writes a JSON body and reads the response's
 * "data" property. Any failure is logged and turned into an empty result, so callers cannot tell
 * an error from an empty answer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json.Linq;

namespace ElriZa.Services
{
    public class CalcApiContentService : ICalcApiContentService
    {
        private readonly IDnsConfigService _dnsConfigService;
        private readonly ITokenService _tokenService;
        private readonly ILogger _logger;

        public CalcApiContentService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<CalcApiContentService>();
            _dnsConfigService = dnsConfigService;
            _tokenService = tokenService;
        }

        public async Task<string> GetMergeFieldJsPath(string accessToken, string tableId, string fieldId, int fileOrder)
        {

            // Table id "-3" forces file order 1 whatever the caller passed: tableId "-3" with
            // fileOrder 4 sends fileOrder 1.
            if (tableId == "-3")
                fileOrder = 1;
            try
            {
                var url = _dnsConfigService.CalcApiUrl + "/api/content/mergefield/jspath";
                var webRequest = WebRequest.Create(url);
                webRequest.Method = "POST";
                webRequest.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                var wbody =
                        new JObject
                        {
                            {"tableId", tableId},
                            {"fieldId", fieldId},
                            {"fileOrder", fileOrder},
                        };
                // The JSON must be written and the writer closed before GetResponseAsync, because
                // closing flushes the body into the request stream.
                var stWrite = new StreamWriter(webRequest.GetRequestStream());
                stWrite.Write(wbody.ToString());
                stWrite.Close();
                using (var resp = (await webRequest.GetResponseAsync().ConfigureAwait(false)).GetResponseStream())
                {
                    // A response without a "data" property makes the indexer return null, so
                    // ToString throws; the catch logs it and an empty string is returned.
                    return JObject.Parse(new StreamReader(resp, System.Text.Encoding.UTF8).ReadToEnd())["data"].ToString();
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return string.Empty;
        }

        public async Task<List<string>> GetMergeFieldJsPaths(string accessToken, JArray fields)
        {
            try
            {
                var url = _dnsConfigService.CalcApiUrl + "/api/content/mergefield/jspaths";
                var webRequest = WebRequest.Create(url);
                webRequest.Method = "POST";
                webRequest.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                var stWrite = new StreamWriter(webRequest.GetRequestStream());
                // The caller's JArray is sent unchanged as the whole request body.
                stWrite.Write(fields.ToString());
                stWrite.Close();
                using (var resp = (await webRequest.GetResponseAsync().ConfigureAwait(false)).GetResponseStream())
                {
                    // If "data" is not an array of strings, the conversion throws, and the catch
                    // turns that into an empty list.
                    return JObject.Parse(new StreamReader(resp, System.Text.Encoding.UTF8).ReadToEnd())["data"].ToObject<List<string>>();
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return new List<string>();
        }
    }
}
