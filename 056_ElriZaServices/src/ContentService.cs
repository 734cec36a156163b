/*
 * Gives callers table schemas, table fields, merge-field JS paths and matter-type lookups by
 * forwarding each call, with its access token, to one of two injected services. The constructor
 * maps the configured environment to a name and initializes the RenraRia service with it, so that
 * service is set up before any lookup on it runs. Merge-field paths go to the calc API content
 * service, and every other call goes to the RenraRia service. Only the schema and field lookups
 * catch errors: they log the exception and return null, while the other calls let failures reach
 * the caller.
 */
using ElriZa.Services.Contracts;
using Newtonsoft.Json.Linq;
using System;
using Newtonsoft.Json.Schema;
using System.Collections.Generic;
using System.Dynamic;
using System.Net.Http;
using System.Threading.Tasks;
using ElriZa.Services.Logging;
using ElriZa.Services.DI;
using System.Drawing.Imaging;
using System.IO;
using Newtonsoft.Json;
using ElriZa.LeapEventsService;
using ElriZa.Services.Models;
using ValbeLio.Api.Model;

namespace ElriZa.Services
{
    public class ContentService : IContentService
    {
        private ILogger _logger;
        private ICalcApiContentService _calcApiContentService;
        private IRenraRiaService _renraRiaService;

        public ContentService(IDnsConfigService dnsConfigService, ICalcApiContentService calcApiContentService, IServiceOptions serviceOptions, IRenraRiaService renraRiaService)
        {
            _logger = LoggerFactory.Create<ContentService>();
            _calcApiContentService = calcApiContentService;

            this._renraRiaService = renraRiaService;

            // initialize renraria service
            string environment = String.Empty;
            // LIVE maps to "Live" and TEST and DEV share "Test"; any other value matches no case,
            // so Initialize receives String.Empty.
            switch (serviceOptions.Environment)
            {
                case ValbeLio.Api.Model.Environment.LIVE:
                    environment = "Live";
                    break;
                case ValbeLio.Api.Model.Environment.TEST:
                case ValbeLio.Api.Model.Environment.DEV:
                    environment = "Test";
                    break;
            }
            _renraRiaService.Initialize(environment);
        }
         
        public async Task<JSchema> GetApiSchema(string accessToken, string tableId)
        {
            JSchema schema;
            try
            {
                // Fetches the table with false as GetTable's third argument and keeps only its
                // ApiSchema; a failed call is logged and turns into null, so callers test for null
                // instead of catching.
                schema = (await _renraRiaService.GetTable(accessToken, tableId, false)).ApiSchema;
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                schema = null;
            }

            return schema;
        }

        public async Task<string> GetJsPathOfMergeField(string accessToken, string tableId, string fieldId, int fileOrder)
        {
            return await _calcApiContentService.GetMergeFieldJsPath(accessToken, tableId, fieldId, fileOrder);
        }

        public async Task<List<string>> GetJsPathsOfMergeFields(string accessToken, JArray fields)
        {
            return await _calcApiContentService.GetMergeFieldJsPaths(accessToken, fields);
        }

        public async Task<MatterTypeChildrenInfo> GetMatterTypeChildren(string accessToken, string matterTypeId, string state)
        {
            return await _renraRiaService.GetMatterTypeChildren(accessToken, matterTypeId, state);
        }

        public async Task<MatterTypeInfo> GetMatterTypeInfo(string accessToken, string matterTypeId)
        {
            return await _renraRiaService.GetMatterTypeInfo(accessToken, matterTypeId);
        }

        public async Task<JArray> GetTableFields(string accessToken, string tableId, bool includeCardFields)
        {
            JArray result;
            try
            {
                // The object returned by GetFields is converted with JArray.FromObject; as in
                // GetApiSchema, any exception from the call or the conversion is logged and yields
                // null.
                result = JArray.FromObject(await _renraRiaService.GetFields(accessToken, tableId, includeCardFields));
            }
            catch(Exception ex)
            {
                _logger.Error(ex);
                result = null;
            }

            return result;
        }

        public async Task<List<MatterTypeInfo>> GetTopLevelMatterTypes(string accessToken, string state)
        {
            return await _renraRiaService.GetTopLevelMatterTypes(accessToken, state);
        }

    }
}
