/*
 * Reads table fields, JSON schemas, merge-field paths and matter-type trees from the schema API at
 * _dnsConfigService.SchemaApi. Each method creates a WebRequest and has ApiRequestHelper apply the
 * default headers with the access token and _tokenService. It then awaits the response, reads the
 * whole body as UTF-8 and parses it with Newtonsoft. The two POST methods write their JSON body to
 * the request stream before asking for the response. Exceptions, including the WebException that
 * HttpWebRequest raises for a non-success status, are logged and replaced by a fallback that
 * differs per method: an empty JArray, an empty JSchema, an empty string, an empty list or null.
 * GetMatterTypeChildren filters the children it receives and orders them with GetSortOrder.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Collections.Generic;

namespace ElriZa.Services
{
    /// <summary>
    /// Implements IContentService against the schema API. It holds only the injected services, so
    /// calls are independent of each other.
    /// </summary>
    public class SchemaApiService : IContentService
    {
        private readonly IDnsConfigService _dnsConfigService;
        private readonly ITokenService _tokenService;
        private readonly ILogger _logger;

        public SchemaApiService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            // The logger comes from LoggerFactory rather than injection and receives every caught
            // exception.
            _logger = LoggerFactory.Create<SchemaApiService>();
            _dnsConfigService = dnsConfigService;
            _tokenService = tokenService;
        }

        /// <summary>
        /// Returns the "data" array of a table's fields. For example, table "T1" with
        /// includeCardFields true requests /api/tables/T1/fields?includeCardFields=true, because
        /// bool.ToString gives "True" and ToLower lowercases it.
        /// </summary>
        public async Task<JArray> GetTableFields(string accessToken, string tableId, bool includeCardFields)
        {
            try
            {
                var webRequest = WebRequest.Create(_dnsConfigService.SchemaApi + "/api/tables/" + tableId + "/fields?includeCardFields=" + includeCardFields.ToString().ToLower());
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                
                webRequest.Method = "GET";
                webRequest.ContentType = "application/json";
                WebResponse webResponse = await webRequest.GetResponseAsync().ConfigureAwait(false);
                using (Stream stream = webResponse.GetResponseStream())
                {
                    // If "data" is missing, the indexer returns null and the cast passes that null
                    // through instead of the empty fallback. If "data" is not an array, the cast
                    // throws and the empty JArray is returned.
                    return (JArray)JObject.Parse(new StreamReader(stream, Encoding.UTF8).ReadToEnd())["data"];
                }
            }
            catch(Exception e)
            {
                _logger.Error(e);
            }
            
            return new JArray();
        }

        /// <summary>
        /// Parses the whole body as a JSON Schema for the table. Any exception, including a body
        /// that is not a valid schema, is logged and yields an empty JSchema.
        /// </summary>
        public async Task<JSchema> GetApiSchema(string accessToken, string tableId)
        {
            try
            {
                var webRequest = WebRequest.Create(_dnsConfigService.SchemaApi + "/api/tables/" + tableId + "/apischema");
                webRequest.Method = "GET";
                webRequest.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                WebResponse webResponse = await webRequest.GetResponseAsync().ConfigureAwait(false);
                using (Stream stream = webResponse.GetResponseStream())
                {
                    return JSchema.Parse(new StreamReader(stream, Encoding.UTF8).ReadToEnd());
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return new JSchema();
        }

        /// <summary>
        /// Asks for the path of one merge field. For example, it posts
        /// {"tableId":"T1","fieldId":"F1","fileOrder":0} and returns the "data" value as text.
        /// </summary>
        public async Task<string> GetJsPathOfMergeField(string accessToken, string tableId, string fieldId, int fileOrder)
        {
            try
            {
                var webRequest = WebRequest.Create(_dnsConfigService.SchemaApi + "/api/mergefield/jspath");
                webRequest.Method = "POST";
                webRequest.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                JObject obj = new JObject { { "tableId", tableId }, { "fieldId", fieldId }, { "fileOrder", fileOrder } };
                // The body is written and the writer is closed, which also closes the request
                // stream, before GetResponseAsync. The request body has to be complete before the
                // response is requested.
                var streamWriter = new StreamWriter(webRequest.GetRequestStream());
                streamWriter.Write(obj.ToString());
                streamWriter.Close();
                WebResponse webResponse = await webRequest.GetResponseAsync().ConfigureAwait(false);
                using (Stream stream = webResponse.GetResponseStream())
                {
                    // For a JSON string value, JValue.ToString returns the bare text without
                    // quotes. A missing "data" throws here, and the method returns the
                    // empty-string fallback.
                    return JObject.Parse(new StreamReader(stream, Encoding.UTF8).ReadToEnd())["data"].ToString();
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return string.Empty;
        }

        /// <summary>
        /// Batch form of GetJsPathOfMergeField. The caller's array is posted unchanged as the body,
        /// and "data" is converted to a list of strings, or an empty list on failure.
        /// </summary>
        public async Task<List<string>> GetJsPathsOfMergeFields(string accessToken, JArray fields)
        {
            try
            {
                var webRequest = WebRequest.Create(_dnsConfigService.SchemaApi + "/api/mergefield/jspaths");
                webRequest.Method = "POST";
                webRequest.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);
                var streamWriter = new StreamWriter(webRequest.GetRequestStream());
                streamWriter.Write(fields.ToString());
                streamWriter.Close();
                WebResponse webResponse = await webRequest.GetResponseAsync().ConfigureAwait(false);
                using (Stream stream = webResponse.GetResponseStream())
                {
                    return JObject.Parse(new StreamReader(stream, Encoding.UTF8).ReadToEnd())["data"].ToObject<List<string>>();
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return new List<string>();
        }

        /// <summary>
        /// Fetches a matter type with includeAncestors=true and returns its Data part, or null on
        /// failure.
        /// </summary>
        public async  Task<MatterTypeInfo> GetMatterTypeInfo(string accessToken, string matterTypeId)
        {
            try
            {
                var webRequest = WebRequest.Create(_dnsConfigService.SchemaApi + $"/api/mattertypes/{matterTypeId}?includeAncestors=true");
                webRequest.Method = "GET";
                webRequest.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);

                WebResponse webResponse = await webRequest.GetResponseAsync().ConfigureAwait(false);
                using (Stream stream = webResponse.GetResponseStream())
                {
                    var schemaMatterTypeInfoResponse = JsonConvert.DeserializeObject<SchemaMatterTypeInfoResponse>(new StreamReader(stream, Encoding.UTF8).ReadToEnd());
                    var data = schemaMatterTypeInfoResponse.Data;
                    if(schemaMatterTypeInfoResponse.Ancestors != null)
                    {
                        // Ancestors arrive as a dictionary, and only its values are kept. Each one
                        // is tagged "MatterType", which overwrites any type the response gave.
                        // When Ancestors is null, data.Ancestors keeps whatever was deserialized.
                        data.Ancestors = schemaMatterTypeInfoResponse.Ancestors.Values.ToList<Ancestor>();
                        data.Ancestors.ForEach(a =>
                        {
                            a.Type = "MatterType";
                        });
                    }
                    return data;
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return null;
        }

        /// <summary>
        /// Returns the direct children of a matter type that apply to the given state, folders
        /// first, together with the sorted ancestors. The result is null on failure.
        /// </summary>
        public async Task<MatterTypeChildrenInfo> GetMatterTypeChildren(string accessToken, string matterTypeId, string state)
        {
            try
            {
                var webRequest = WebRequest.Create(_dnsConfigService.SchemaApi + $"/api/mattertypes/{matterTypeId}/children?includeAncestors=true&includeDeleted=false&standardOnly=false&sort=name asc");
                webRequest.Method = "GET";
                webRequest.ContentType = "application/json";

                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);

                WebResponse webResponse = await webRequest.GetResponseAsync().ConfigureAwait(false);
                using (Stream stream = webResponse.GetResponseStream())
                {
                    var schemaPrecedentChildrenInfoResponse = JsonConvert.DeserializeObject<SchemaPrecedentChildrenInfoResponse>(new StreamReader(stream, Encoding.UTF8).ReadToEnd());
                    var matterTypeChildrenInfo = new MatterTypeChildrenInfo();
                    // When there are no rows, both collections are set to empty ones rather than
                    // left null, so callers can enumerate them.
                    if (schemaPrecedentChildrenInfoResponse.TotalRows > 0)
                    {
                        // A child is kept only when its ParentId equals the requested id and one
                        // of its states is named "All" or matches state. With state "NSW", a child
                        // with states ["All"] is kept, and a child with only ["VIC"] is dropped.
                        matterTypeChildrenInfo.Precedents = schemaPrecedentChildrenInfoResponse.Data
                            .Where(a => a.ParentId == matterTypeId && a.States.Any(s => s.Name == "All" || s.Name == state))
                            .OrderBy(p => this.GetSortOrder(p.SortOrder, p.Type))
                            .ToArray<SchemaPrecedentInfo>();
                        // Ancestors are ordered by their own SortOrder, not by GetSortOrder, so
                        // folders get no offset here.
                        matterTypeChildrenInfo.Ancestors = schemaPrecedentChildrenInfoResponse.Ancestors.Values.OrderBy(a => a.SortOrder).ToList<Ancestor>();
                    }
                    else
                    {
                        matterTypeChildrenInfo.Precedents = new SchemaPrecedentInfo[0];
                        matterTypeChildrenInfo.Ancestors = new List<Ancestor>();
                    }

                    return matterTypeChildrenInfo;
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return null;
        }

        /// <summary>
        /// Returns the top level of the matter-type tree for a state as a list. The state is
        /// inserted into the query unescaped. The result is null on failure.
        /// </summary>
        public async  Task<List<MatterTypeInfo>> GetTopLevelMatterTypes(string accessToken, string state)
        {
            try
            {
                var webRequest = WebRequest.Create(_dnsConfigService.SchemaApi + $"/api/mattertypes/tree?state={state}&includeDeleted=false");
                webRequest.Method = "GET";
                webRequest.ContentType = "application/json";
                ApiRequestHelper.ApplyDefaultRequestHeaders(webRequest, accessToken, _tokenService);

                WebResponse webResponse = await webRequest.GetResponseAsync().ConfigureAwait(false);
                using (Stream stream = webResponse.GetResponseStream())
                {
                    return JsonConvert.DeserializeObject<SchemaMatterTypesTreeInfoResponse>(new StreamReader(stream, Encoding.UTF8).ReadToEnd()).Data.ToList();
                }
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }

            return null;
        }

        /// <summary>
        /// Subtracts 10000 from the sort order of folders so that they sort ahead of other types.
        /// For example, a folder with 5 becomes -9995 and sorts before a precedent with 2. A folder
        /// with 10050 becomes 50 and sorts after that precedent.
        /// </summary>
        private int GetSortOrder(int sortOrder, string type)
        {
            if (type == "Folder")
            {
                sortOrder = sortOrder - 10000;
            }

            return sortOrder;
        }
    }
}
