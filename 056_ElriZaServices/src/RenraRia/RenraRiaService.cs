/*
 * Reads RenraRia content over HTTP: JavaScript snippets, matter type schemes, tables, fields and
 * the matter type hierarchy. JSON responses are mapped onto the program's own models through a
 * mapper built in the constructor. Each content URL is the base URL, then an environment code read
 * from the caller's auth token, then the project id set by Initialize. Initialize must therefore
 * run first, or the project segment is empty. Every request gets the token service's default
 * headers. Failures are mostly logged and swallowed, with each method returning its own empty,
 * null or blank-table result instead of throwing.
 */
using AutoMapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using ElriZa.WriteBack;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.Services.RenraRia
{
    public class RenraRiaService : IRenraRiaService
    {
        private readonly IMapper _mapper;
        private readonly ILogger _logger;
        private readonly ITokenService _tokenService;
        /// <summary>
        /// The configured API base with any trailing slash removed, so appending "/segment" gives a
        /// single slash.
        /// </summary>
        private readonly string _baseUrl;

        /// <summary>
        /// Set only by Initialize and null until then; string interpolation turns null into an
        /// empty path segment.
        /// </summary>
        private string _projectId;

        public RenraRiaService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<RenraRiaService>();

            _baseUrl = dnsConfigService.RenraRiaApi.TrimEnd('/');

            // One mapper is built per service instance from the registration extensions below, and
            // every later Map call goes through it.
            var config = new MapperConfiguration(mapperConfig =>
            {
                mapperConfig.AddTableListItemSchemeToRenraRiaTableMapping();
                mapperConfig.AddTableContentToRenraRiaTableMapping();
                mapperConfig.AddTableWithFieldsDataToRenraRiaTableMapping();
                mapperConfig.AddFieldSchemeToLeapLocalFieldMapping();
                mapperConfig.AddMatterTypeDataToMatterTypeInfoMapping();
                mapperConfig.AddMatterTypeDataToSchemaPrecedentInfoMapping();
            });
            _mapper = config.CreateMapper();
            _tokenService = tokenService;
        }
        /// <summary>
        /// Must be called before any content request, because every content URL embeds the project
        /// id.
        /// </summary>
        public void Initialize(string projectId)
        {
            _projectId = projectId;
        }

        /// <summary>
        /// Fetches the snippets through the RestSharp helpers rather than HttpClient. The list
        /// stays empty when the status is unsuccessful or when anything throws, because the
        /// exception is only logged.
        /// </summary>
        public async Task<List<JavaScriptSnippet>> GetAll(string authToken)
        {
            var snippets = new List<JavaScriptSnippet>();

            try
            {
                var client = _baseUrl.CreateClient();

                var request = "/JavaScriptSnippets/all".CreateRequest(Method.Get, authToken);
                request.AddHeader("User-Agent", "Office Automation");

                // Adds the token service's default headers after the request has been built with
                // the auth token.
                request.ApplyDefaultRequestHeaders(_tokenService);

                var response = await client.ExecuteAsync(request);

                if (response.IsSuccessful)
                {
                    snippets = JsonConvert.DeserializeObject<List<JavaScriptSnippet>>(response.Content);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return snippets;
        }

        /// <summary>
        /// Makes two round trips: the scheme lookup gathers the table ids, then one query fetches
        /// all those tables. If no ids were gathered, the query is still sent with an empty id
        /// list.
        /// </summary>
        public async Task<List<ILeapTable>> GetAllMatterSchemeTables(string authToken, string matterTypeId, string state = null)
        {
            var tableIds = await GetAllMatterSchemeTableIds(authToken, matterTypeId, state);

            return await TablesQuery(authToken, new TablesQueryRequest() { IdList = tableIds });
        }

        /// <summary>
        /// Collects every table id referenced by a matter type's scheme: cards, definable tables
        /// and the four substitution groups.
        /// </summary>
        public async Task<List<string>> GetAllMatterSchemeTableIds(string authToken, string matterTypeId, string state = null)
        {
            var tableIds = new List<string>();

            try
            {
                // GetMatterTypeScheme returns null on an unsuccessful status. Reading Data from
                // null then throws, and the catch returns the list as it stands, which is empty at
                // that point.
                var schemeResponse = await GetMatterTypeScheme(authToken, matterTypeId, state);

                tableIds.AddRange(schemeResponse.Data.Cards.Select(t => t.TableId));
                tableIds.AddRange(schemeResponse.Data.DefinableTables.Select(t => t.TableId));
                tableIds.AddRange(schemeResponse.Data.SubstitutionTables.Client.Tables.Select(t => t.TableId));
                tableIds.AddRange(schemeResponse.Data.SubstitutionTables.OtherSide.Tables.Select(t => t.TableId));
                tableIds.AddRange(schemeResponse.Data.SubstitutionTables.OtherSideInsurer.Tables.Select(t => t.TableId));
                tableIds.AddRange(schemeResponse.Data.SubstitutionTables.OtherSideSolicitor.Tables.Select(t => t.TableId));

                // A table can appear in several groups, so duplicates are removed; for example,
                // ["7", "9", "7"] becomes ["7", "9"]. If a group throws partway through, the catch
                // returns the ids added so far without this step.
                tableIds = tableIds.Distinct().ToList();
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return tableIds;
        }

        /// <summary>
        /// Unlike the public methods, this one has no catch. Network and JSON errors propagate to
        /// the caller, while an unsuccessful status yields null.
        /// </summary>
        private async Task<GetMatterTypeSchemeResponse> GetMatterTypeScheme(string authToken, string matterTypeId, string state = null)
        {
            using (var httpClient = new HttpClient())
            {
                // The environment code comes from the token itself, so one service instance
                // targets whichever environment the caller's token belongs to.
                var envCode = authToken.GetRenraRiaEnvironmentCode();

                var url = $"{_baseUrl}/{envCode}/{_projectId}/Content/mattertypes/{matterTypeId}/scheme";

                using (var request = new HttpRequestMessage())
                {
                    request.Method = new HttpMethod("GET");
                    request.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                    request.RequestUri = new Uri(url, UriKind.RelativeOrAbsolute);

                    request.ApplyDefaultRequestHeaders(authToken, _tokenService);

                    var response = await httpClient.SendAsync(request);

                    if (!response.IsSuccessStatusCode)
                        return null;

                    var resultAsString = response.Content.ReadAsStringAsync().Result;

                    var schemeResponse = JsonConvert.DeserializeObject<GetMatterTypeSchemeResponse>(resultAsString);

                    return schemeResponse;
                }
            }
        }

        /// <summary>
        /// POSTs the request object as UTF-8 JSON to the tables query endpoint and maps each
        /// returned list item to a RenraRiaTable. The result is empty on an unsuccessful status or
        /// on any exception.
        /// </summary>
        public async Task<List<ILeapTable>> TablesQuery(string authToken, TablesQueryRequest request)
        {
            var result = new List<ILeapTable>();

            try
            {
                using (var httpClient = new HttpClient())
                {
                    var envCode = authToken.GetRenraRiaEnvironmentCode();

                    var url = $"{_baseUrl}/{envCode}/{_projectId}/Content/tables/query";

                    using (var request_ = new HttpRequestMessage())
                    {
                        request_.Method = new HttpMethod("POST");
                        request_.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                        request_.RequestUri = new Uri(url, UriKind.RelativeOrAbsolute);

                        request_.ApplyDefaultRequestHeaders(authToken, _tokenService);
                        // The whole TablesQueryRequest, including its IdList, is serialized as the
                        // body.
                        request_.Content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");

                        var response = await httpClient.SendAsync(request_);

                        if (!response.IsSuccessStatusCode)
                            return result;

                        var resultAsString = response.Content.ReadAsStringAsync().Result;

                        var tablesQueryResponse = JsonConvert.DeserializeObject<TablesQueryResponse>(resultAsString);

                        // The whole list is mapped in one call; each RenraRiaTable is then stored
                        // as an ILeapTable.
                        result.AddRange(_mapper.Map<List<TableListItemScheme>, List<RenraRiaTable>>(tablesQueryResponse.Data));
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return result;
        }

        /// <summary>
        /// Runs the same query as GetAllMatterSchemeTables without the scheme lookup, for callers
        /// that already hold the ids.
        /// </summary>
        public async Task<List<ILeapTable>> GetAllTables(string authToken, List<string> tableIds)
        {
            return await TablesQuery(authToken, new TablesQueryRequest() { IdList = tableIds });
        }

        /// <summary>
        /// Fetches one table's content. The two failure results differ: an unsuccessful status
        /// returns null, while an exception returns a new empty RenraRiaTable, so callers must
        /// handle both.
        /// </summary>
        public async Task<ILeapTable> GetTable(string authToken, string tableId, bool basedOnCard = false)
        {
            try
            {
                var envCode = authToken.GetRenraRiaEnvironmentCode();

                var url = $"{_baseUrl}/{envCode}/{_projectId}/Content/tables/content/{tableId}";

                using (var httpClient = new HttpClient())
                {
                    using (var request_ = new HttpRequestMessage())
                    {
                        request_.Method = new HttpMethod("GET");
                        request_.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                        request_.RequestUri = new Uri(url, UriKind.RelativeOrAbsolute);

                        request_.ApplyDefaultRequestHeaders(authToken, _tokenService);

                        var response = await httpClient.SendAsync(request_);

                        if (!response.IsSuccessStatusCode)
                            return null;
                    
                        var resultAsString = response.Content.ReadAsStringAsync().Result;

                    
                        var tableResponse = JsonConvert.DeserializeObject<GetTableContentResponse>(resultAsString);

                        // Maps the whole response object, not a Data property as
                        // GetTableWithFields does.
                        var table = _mapper.Map<GetTableContentResponse, RenraRiaTable>(tableResponse);

                        return table;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                return new RenraRiaTable();
            }
        }

        /// <summary>
        /// Fetches a table together with its fields; when basedOnCard is true, the query string
        /// also asks for card fields. Failure results follow GetTable (null on an unsuccessful
        /// status, an empty table on an exception), but here the exception is logged at debug
        /// level.
        /// </summary>
        public async Task<ILeapTable> GetTableWithFields(string authToken, string tableId, bool basedOnCard = false)
        {
            try
            {
                var envCode = authToken.GetRenraRiaEnvironmentCode();

                var url = $"{_baseUrl}/{envCode}/{_projectId}/Content/tables/{tableId}/tableWithFields";
                if (basedOnCard)
                {
                    url += "?includeCardFields=true";
                }

                using (var httpClient = new HttpClient())
                {
                    using (var request_ = new HttpRequestMessage())
                    {
                        request_.Method = new HttpMethod("GET");
                        request_.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                        request_.RequestUri = new Uri(url, UriKind.RelativeOrAbsolute);

                        request_.ApplyDefaultRequestHeaders(authToken, _tokenService);

                        var response = await httpClient.SendAsync(request_);

                        if (!response.IsSuccessStatusCode)
                            return null;

                        var resultAsString = response.Content.ReadAsStringAsync().Result;

                        
                        var tableWithFieldsResponse = JsonConvert.DeserializeObject<GetTableWithFieldsResponse>(resultAsString);

                        // Only the Data part of the response is mapped.
                        var table = _mapper.Map<GetTableWithFieldsDataResponse, RenraRiaTable>(tableWithFieldsResponse.Data);

                        return table;
                    }
                }                    
            }
            catch (Exception ex)
            {
                _logger.Debug(ex);
                return new RenraRiaTable();
            }
        }

        ///<inheritdoc/>
        public async Task<List<IAlbeRel>> GetFields(string authToken, string tableId, bool basedOnCard = false)
        {
            // Lists a table's fields, optionally including card fields, and maps each FieldScheme
            // to a LocalAlbeRel. Returns an empty list on an unsuccessful status or any exception.
            var fields = new List<IAlbeRel>();

            try
            {
                using (var httpClient = new HttpClient())
                {
                    var envCode = authToken.GetRenraRiaEnvironmentCode();

                    var url = $"{_baseUrl}/{envCode}/{_projectId}/Content/tables/{tableId}/fields";
                    if (basedOnCard)
                    {
                        url += "?includeCardFields=true";
                    }

                    using (var request = new HttpRequestMessage() )
                    {
                        request.Method = new HttpMethod("GET");
                        request.Headers.Accept.Add(MediaTypeWithQualityHeaderValue.Parse("application/json"));
                        request.RequestUri = new Uri(url, UriKind.RelativeOrAbsolute);

                        request.ApplyDefaultRequestHeaders(authToken, _tokenService);

                        var response = await httpClient.SendAsync(request);

                        if (!response.IsSuccessStatusCode)
                            return fields;

                        var resultAsString = response.Content.ReadAsStringAsync().Result;

                        var fieldResponse = JsonConvert.DeserializeObject<GetFieldsResponse>(resultAsString);

                        fields.AddRange(_mapper.Map<List<FieldScheme>, List<LocalAlbeRel>>(fieldResponse.Data));
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return fields;
        }

        /// <summary>
        /// Uses WebRequest instead of HttpClient. Its GetResponseAsync throws on an unsuccessful
        /// HTTP status, so such responses land in the catch and the method returns null.
        /// </summary>
        public async Task<MatterTypeChildrenInfo> GetMatterTypeChildren(string accessToken, string matterTypeId, string state)
        {
            try
            {
                var envCode = accessToken.GetRenraRiaEnvironmentCode();

                var baseURL = _baseUrl;
                // Asks the service to include ancestors and to sort by name ascending; %20 is an
                // already-encoded space.
                var appUrl = $"{baseURL}/{envCode}/{_projectId}/content/mattertypes/{matterTypeId}/children?includeAncestors=true&sort=name%20asc";
                var request = WebRequest.Create(appUrl);
                request.Method = "GET";
                request.ContentType = "application/json";
                request.ApplyDefaultRequestHeaders(accessToken, _tokenService);
                var asyncTask = request.GetResponseAsync().ConfigureAwait(false);

                var response = await asyncTask;
                using (var dataStream = response.GetResponseStream())
                {
                    var encode = Encoding.GetEncoding("utf-8");
                    var reader = new StreamReader(dataStream, encode);
                    var val = reader.ReadToEnd();
                    var result = JsonConvert.DeserializeObject<GetMatterTypeChildrenResponse>(val);

                    var children = result.Data.Children;
                    var ancestors = result.Data.Ancestors
                        .Select(a => new Ancestor { Id = a.Id, MatterTypeId = null, Name = a.Name, SortOrder = 0, Type = a.Type })
                        .ToList();
                    // The requested matter type is appended after the returned ancestors, so the
                    // list always ends with it.
                    ancestors.Add(new Ancestor { Id = result.Data.MatterType.Id, MatterTypeId = null, Name = result.Data.MatterType.Name, SortOrder = 0, Type = result.Data.MatterType.Type });

                    var schemaPrecedentInfos = _mapper.Map<IEnumerable<MatterTypeData>, List<SchemaPrecedentInfo>>(children);

                    // Sorting by the adjusted sort order puts folders ahead of other children (see
                    // GetSortOrder). OrderBy is stable, so ties keep the mapped order.
                    var precedents = schemaPrecedentInfos
                        .OrderBy(p => GetSortOrder(p.SortOrder, p.Type))
                        .ToArray();

                    return new MatterTypeChildrenInfo()
                    {
                        Ancestors = ancestors,
                        Precedents = precedents
                    };
                }
            }

            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return null;
        }

        /// <summary>
        /// Downloads every matter type in the project and picks the one with the given id. It then
        /// maps that to MatterTypeInfo, sets the region from the token in lower case, fills empty
        /// state aliases and rebuilds the ancestor chain from the same downloaded list.
        /// </summary>
        public async Task<MatterTypeInfo> GetMatterTypeInfo(string accessToken, string matterTypeId)
        {
            try
            {
                var envCode = accessToken.GetRenraRiaEnvironmentCode();

                var baseURL = _baseUrl;
                var appUrl = $"{baseURL}/{envCode}/{_projectId}/content/mattertypes";
                var request = WebRequest.Create(appUrl);
                
                request.Method = "GET";
                request.ContentType = "application/json";
                request.ApplyDefaultRequestHeaders(accessToken, _tokenService);
                var asyncTask = request.GetResponseAsync().ConfigureAwait(false);

                var response = await asyncTask;
                using (var dataStream = response.GetResponseStream())
                {
                    var encode = Encoding.GetEncoding("utf-8");
                    var reader = new StreamReader(dataStream, encode);
                    var val = reader.ReadToEnd();
                    var matterTypeDatas = JsonConvert.DeserializeObject<GetMatterTypesResponse>(val).Data;

                    var matterTypeData = matterTypeDatas
                        .Where(r => r.Id == matterTypeId)
                        .FirstOrDefault();

                    var result = _mapper.Map<MatterTypeData, MatterTypeInfo>(matterTypeData);
                    result.Region = accessToken.GetTokenRegion().ToLower();

                    // A state whose alias dictionary exists but is empty gets its own name as the
                    // only key, with an empty value. A state named N with no aliases ends up as
                    // {N: ""}.
                    foreach (var s in result.States)
                    {
                        if (s.Alias != null && s.Name != null && s.Alias.Count() == 0)
                        {
                            s.Alias.Add(s.Name, string.Empty);
                        }
                    }

                    // A root matter type has a blank ParentId and keeps the Ancestors list exactly
                    // as mapped.
                    if (!string.IsNullOrWhiteSpace(matterTypeData.ParentId))
                    {
                        // Passing true labels each added ancestor "MatterType" instead of with its
                        // own type.
                        result.Ancestors = GetAncestors(result.Ancestors, matterTypeDatas, matterTypeData.ParentId, true);
                    }

                    return result;
                }
            }

            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return null;
        }

        /// <summary>
        /// Get top level MatterTypes for a given state.
        /// </summary>
        /// <remarks>Mostly used for retrieving all MatterTypes for a given state.</remarks>
        public async Task<List<MatterTypeInfo>> GetTopLevelMatterTypes(string accessToken, string state)
        {
            // Requests the matter type tree filtered by state and returns its Data as a list. Any
            // error, including an unsuccessful status thrown by WebRequest, gives null rather than
            // an empty list.
            try
            {
                var envCode = accessToken.GetRenraRiaEnvironmentCode();

                var baseURL = $"{_baseUrl}/{envCode}/{_projectId}";
                var appUrl = $"{baseURL}/content/mattertypestree?state={state}";
                var request = WebRequest.Create(appUrl);

                request.Method = "GET";
                request.ContentType = "application/json";
                request.ApplyDefaultRequestHeaders(accessToken, _tokenService);
                var asyncTask = request.GetResponseAsync().ConfigureAwait(false);

                var response = await asyncTask;
                using (var dataStream = response.GetResponseStream())
                {
                    var encode = Encoding.GetEncoding("utf-8");
                    var reader = new StreamReader(dataStream, encode);
                    var val = reader.ReadToEnd();

                    var result = JsonConvert.DeserializeObject<SchemaMatterTypesTreeInfoResponse>(val);

                    return result.Data.ToList();
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return null;
        }

        /// <summary>
        /// Walks parent links through the already-downloaded matter types, inserting each parent
        /// found at index 0 so the list runs from the top-most ancestor down. For a chain C to B to
        /// A, starting at parent B, B is inserted and then A before it, giving [A, B, existing
        /// items]. The walk stops at a blank parent id or an id missing from the list, and it
        /// modifies and returns the same list instance.
        /// </summary>
        private List<Ancestor> GetAncestors (List<Ancestor> ancestors, IEnumerable<MatterTypeData> matterTypeDatas, string parentId, bool useMatterTypeAsType = false)
        {
            var matterTypeData = matterTypeDatas
                .Where(m => m.Id == parentId)
                .FirstOrDefault();

            if (matterTypeData != null)
            {
                ancestors.Insert(0, new Ancestor { Id = matterTypeData.Id, MatterTypeId = null, Name = matterTypeData.Name, SortOrder = 0, Type = useMatterTypeAsType ? "MatterType" : matterTypeData.Type });

                if (!string.IsNullOrWhiteSpace(matterTypeData.ParentId))
                {
                    return GetAncestors(ancestors, matterTypeDatas, matterTypeData.ParentId, useMatterTypeAsType);
                }
            }
            return ancestors;
        }

        /// <summary>
        /// Moves folders ahead of other items by lowering their sort order by 10000. A folder with
        /// 5 becomes -9995 and sorts before an item with 1, while folders still order among
        /// themselves by their original values.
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
