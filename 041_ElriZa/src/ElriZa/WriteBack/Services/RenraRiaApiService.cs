/*
 * Fetches matter types, tables, layouts and critical-date schemes from a remote content API over
 * HTTP. Each URL is built from a configured base address, a lowercase region code and a project
 * segment of "live" or "test". Every request method follows the same path: it may swap the region
 * for a country code read from the bearer token, builds the URL, and sends a GET or a POST with a
 * JSON query body. It then throws ApplicationException on a non-success status and deserializes
 * the body with Newtonsoft.Json. GetMatterType chains the others: it reads the scheme, collects
 * substitution table ids across four roles, fetches those tables through GetTables and writes each
 * table's name back into the scheme.
 */
using ElriZa.Core.Config;
using ElriZa.Core.DTOs;
using ElriZa.Core.Services.Contracts;
using ElriZa.WriteBack.Services.Contracts;
using ElriZa.WriteBack.DTOs;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services
{
    public class RenraRiaApiService : IRenraRiaApiService
    {
        private readonly IOptions<ApiSettings> _apiSettings;
        /// <summary>
        /// Base address read once from settings. The URLs put the region straight after it with
        /// nothing added in between, so any separator has to be part of the setting itself.
        /// </summary>
        private readonly string _apiUrl;
        /// <summary>
        /// Fixed at construction to either "live" or "test"; every URL uses it as the segment after
        /// the region.
        /// </summary>
        private readonly string _projectId;
        /// <summary>
        /// Left writable because each request method may replace "au" with a country code taken
        /// from the token. The replacement stays for the life of this instance, so later calls skip
        /// the check and keep that code.
        /// </summary>
        private string _envCode;

        /// <summary>
        /// Reads all URL parts from settings once. Region and Environment must be non-null, since
        /// ToLower is called on both here.
        /// </summary>
        public RenraRiaApiService(IOptions<ApiSettings> apiSettings)
        {
            _apiSettings = apiSettings;
            _apiUrl = _apiSettings.Value.RenraRiaApi;
            // API is lowercase for region
            _envCode = _apiSettings.Value.Region.ToLower();

            // API requires either 'live' or 'test' for the project ID path param rather than the name of the env e.g. 'livebg'
            var _env = _apiSettings.Value.Environment.ToLower();
            // Example: Environment "LiveBG" lowers to "livebg", which contains "live", giving
            // "live"; "UAT" lowers to "uat" and gives "test". Any value without the substring
            // "live" maps to "test".
            _projectId = _env.Contains("live") ? "live" : "test";
        }

        /// <summary>
        /// Fetches the matter type's critical date scheme with a GET and returns only the items of
        /// its "criticalDates" array as dynamic objects.
        /// </summary>
        public async Task<IEnumerable<dynamic>> GetCriticalDatesScheme(string accessToken, string matterTypeId)
        {
            try
            {
                // Quick fix due to AU user not being in same region (AU UI hitting eu users)
                if (_envCode == "au")
                {
                    // If the token yields a null or blank code, the region stays "au", and the
                    // same check runs again on the next call.
                    var countryCode = GetCountryCodeFromToken(accessToken);
                    _envCode = !string.IsNullOrWhiteSpace(countryCode)
                      ? countryCode
                      : _envCode;
                }

                // Example: with base B, region "eu", project "live" and id "42", the request goes
                // to B + "eu/live/Content/MatterTypes/42/criticalDateScheme".
                var url = $"{_apiUrl}{_envCode}/{_projectId}/Content/MatterTypes/{matterTypeId}/criticalDateScheme";

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(url)
                };
                // The same token authorizes the request and, when the region is "au", supplies the
                // country code used in the URL.
                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using var httpClient = new HttpClient();
                var response = await httpClient.SendAsync(request);
                // The body is read before the status check so that the error message below can
                // include the server's response text.
                var result = response.Content.ReadAsStringAsync().Result;

                if (!response.IsSuccessStatusCode)
                {
                    throw new ApplicationException($"Failed getting critical dates scheme for matter type {matterTypeId}. Call to RenraRia API failed - status code: {response.StatusCode} result: {result}");
                }

                // Convert from large heavy JSON payload to only the important
                // critical dates, to be returned later from run script API
                // which is ultimately used in web hook (like MatterFields and Substitutions)
                dynamic resultDeserialized = JsonConvert.DeserializeObject(result);
                // The top level must be a JSON object, or the cast throws. A missing
                // "criticalDates" key gives null from the indexer, so ToString throws. Either
                // exception reaches the caller through the rethrow below.
                return JsonConvert.DeserializeObject<IEnumerable<dynamic>>(((JObject)resultDeserialized)["criticalDates"].ToString());
            }
            catch (Exception ex)
            {
                // `throw;` rethrows the same exception, so the HTTP failure message and original
                // stack trace reach the caller unchanged.
                throw;
            }
        }

        public Task<dynamic> GetFieldDependencies(string accessToken, IEnumerable<dynamic> fieldAndTableIds)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Downloads the whole table through GetTable, then picks the first layout whose matter
        /// type id and state both equal the arguments, using case-sensitive string comparison.
        /// Returns null when no layout matches.
        /// </summary>
        public async Task<LayoutDTOV2> GetLayout(string accessToken, string tableId, string matterTypeId, string matterState)
        {
            try
            {
                var table = await GetTable(accessToken, tableId);

                var layout = table.Layouts.FirstOrDefault(x => x.MatterTypeId == matterTypeId && x.State == matterState);

                return layout;
            }
            catch (Exception ex)
            {
                // Every failure, including a failed HTTP call inside GetTable, is rewrapped here
                // with only its message text; the original exception is not attached as an inner
                // exception.
                throw new ApplicationException($"Error getting layout from table {tableId} with matterTypeId {matterTypeId} and matter state {matterState}. Error: {ex.Message}");
            }
        }

        /// <summary>
        /// Fetches one table's content with a GET and deserializes the whole body into TableDTOV2,
        /// including its layouts.
        /// </summary>
        public async Task<TableDTOV2> GetTable(string accessToken, string tableId)
        {
            try
            {
                // Quick fix due to AU user not being in same region (AU UI hitting eu users)
                if (_envCode == "au")
                {
                    var countryCode = GetCountryCodeFromToken(accessToken);
                    _envCode = !string.IsNullOrWhiteSpace(countryCode)
                      ? countryCode
                      : _envCode;
                }

                // Example: table id "T1" with region "eu" and project "test" gives B +
                // "eu/test/Content/tables/content/T1".
                var url = $"{_apiUrl}{_envCode}/{_projectId}/Content/tables/content/{tableId}";

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(url)
                };
                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using var httpClient = new HttpClient();
                var response = await httpClient.SendAsync(request);
                var result = response.Content.ReadAsStringAsync().Result;

                if (!response.IsSuccessStatusCode)
                {
                    throw new ApplicationException($"Failed getting table {tableId}. Call to RenraRia API failed - status code: {response.StatusCode} result: {result}");
                }

                // A success body that does not fit TableDTOV2 throws during deserialization and is
                // rethrown as is.
                return JsonConvert.DeserializeObject<TableDTOV2>(result);
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Looks a table up by name by posting a query whose name list holds the single class name.
        /// Returns the first table in the response, or null when the response data is empty.
        /// </summary>
        public async Task<TableQueryDTO> GetTableByClassName(string accessToken, string className)
        {
            try
            {
                // Quick fix due to AU user not being in same region (AU UI hitting eu users)
                if (_envCode == "au")
                {
                    var countryCode = GetCountryCodeFromToken(accessToken);
                    _envCode = !string.IsNullOrWhiteSpace(countryCode)
                      ? countryCode
                      : _envCode;
                }

                // This is the same query endpoint used by GetTables and Query; only the request
                // body decides whether tables are matched by name or by id.
                var url = $"{_apiUrl}{_envCode}/{_projectId}/Content/tables/query";

                // Null props are ignored in query so specify which list of names we want.
                var clientRequest = new TableQueryRequestDTO()
                {
                    JsNameList = new List<string>() { className }
                };

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(url)
                };
                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Post;
                // The query is sent as a UTF-8 JSON body serialized by Newtonsoft, so only the
                // name list is set on it.
                request.Content = new StringContent(JsonConvert.SerializeObject(clientRequest), Encoding.UTF8, "application/json");

                using var httpClient = new HttpClient();
                var response = await httpClient.SendAsync(request);
                var result = response.Content.ReadAsStringAsync().Result;

                if (!response.IsSuccessStatusCode)
                {
                    throw new ApplicationException($"Failed getting table for class name {className}. Call to RenraRia API failed - status code: {response.StatusCode} result: {result}");
                }

                var data = JsonConvert.DeserializeObject<TableQueryResponseDTO>(result);

                // FirstOrDefault returns null instead of throwing when no table matches the name,
                // so callers must check for null.
                return data.Data.FirstOrDefault();
            }
            catch (Exception e)
            {
                // Rethrows unchanged, so callers see either the ApplicationException built above
                // or the original HTTP or JSON exception.
                throw;
            }
        }

        public Task<SchemaApiResponse<TableFieldResult>> GetTableFields(string accessToken, IEnumerable<dynamic> fieldPaths)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Will retrieve tables for supplied table ids as long as it has access for that groups.
        /// If no access is available they will not be included in return.
        /// </summary>
        /// <param name="accessToken"></param>
        /// <param name="tableIds"></param>
        /// <returns>List of table DTOs are returned with all data (including layouts)</returns>
        public async Task<TableQueryDTO[]> GetTables(string accessToken, List<string> tableIds)
        {
            // Posts the id list as a query and returns the response's Data as an array. Unlike
            // GetTable, every failure here, HTTP or parsing, comes back as a new
            // ApplicationException.
            try
            {
                // Quick fix due to AU user not being in same region (AU UI hitting eu users)
                if (_envCode == "au")
                {
                    var countryCode = GetCountryCodeFromToken(accessToken);
                    _envCode = !string.IsNullOrWhiteSpace(countryCode)
                      ? countryCode
                      : _envCode;
                }

                // Same URL as GetTableByClassName; here the body carries ids instead of names.
                var url = $"{_apiUrl}{_envCode}/{_projectId}/Content/tables/query";

                // We could add more table ids here if we wanted - they would be added
                // as additional items of the tables array in response.
                // Null props are ignored in query so specify which list of ids we want first.
                var clientRequest = new TableQueryRequestDTO()
                {
                    IdList = tableIds.ToList(),
                };

                // The request is built fresh for each call, because an HttpRequestMessage can be
                // sent only once.
                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(url)
                };
                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Post;
                request.Content = new StringContent(JsonConvert.SerializeObject(clientRequest), Encoding.UTF8, "application/json");

                using var httpClient = new HttpClient();
                var response = await httpClient.SendAsync(request);
                var result = response.Content.ReadAsStringAsync().Result;

                if (!response.IsSuccessStatusCode)
                {
                    throw new ApplicationException($"Failed getting tables {string.Join(", ", tableIds)}. Call to RenraRia API failed - status code: {response.StatusCode} result: {result}");
                }

                var data = JsonConvert.DeserializeObject<TableQueryResponseDTO>(result);
                // The array follows the order of the response, which is not guaranteed to match
                // the order of tableIds. Tables without access are simply absent, so there can be
                // fewer results than ids.
                return data.Data.ToArray();
            }
            catch (Exception e)
            {
                // A non-success status is thrown above and caught here, so its text ends up
                // nested, e.g. "Error getting tables A, B. Error: Failed getting tables A, B. Call
                // to RenraRia API failed - …".
                throw new ApplicationException($"Error getting tables {string.Join(", ", tableIds)}. Error: {e.Message}");
            }
        }

        /// <summary>
        /// Sends the same id query as GetTables but accepts any sequence of ids and returns an
        /// enumerable. tableIds is enumerated once to build the body and again for any error
        /// message.
        /// </summary>
        public async Task<IEnumerable<TableQueryDTO>> Query(string accessToken, IEnumerable<string> tableIds)
        {
            try
            {
                // Quick fix due to AU user not being in same region (AU UI hitting eu users)
                if (_envCode == "au")
                {
                    var countryCode = GetCountryCodeFromToken(accessToken);
                    _envCode = !string.IsNullOrWhiteSpace(countryCode)
                      ? countryCode
                      : _envCode;
                }

                // Shares its endpoint and body shape with GetTables, so the two methods return the
                // same tables for the same ids.
                var url = $"{_apiUrl}{_envCode}/{_projectId}/Content/tables/query";

                // We could add more table ids here if we wanted - they would be added
                // as additional items of the tables array in response.
                // Null props are ignored in query so specify which list of ids we want first.
                var clientRequest = new TableQueryRequestDTO()
                {
                    IdList = tableIds.ToList(),
                };

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(url)
                };
                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Post;
                request.Content = new StringContent(JsonConvert.SerializeObject(clientRequest), Encoding.UTF8, "application/json");

                using var httpClient = new HttpClient();
                var response = await httpClient.SendAsync(request);
                var result = response.Content.ReadAsStringAsync().Result;

                if (!response.IsSuccessStatusCode)
                {
                    throw new ApplicationException($"Failed getting tables {string.Join(", ", tableIds)}. Call to RenraRia API failed - status code: {response.StatusCode} result: {result}");
                }

                var data = JsonConvert.DeserializeObject<TableQueryResponseDTO>(result);
                // ToArray materializes the results, so the caller gets a finished collection
                // rather than a deferred query.
                return data.Data.AsEnumerable().ToArray();
            }
            catch (Exception e)
            {
                // Rewraps every failure with only its message, as GetTables does; the error text
                // names the query instead of the tables.
                throw new ApplicationException($"Error getting tables for query {string.Join(", ", tableIds)}. Error: {e.Message}");
            }
        }

        /// <summary>
        /// Fetches a matter type scheme, then resolves the names of the tables referenced by its
        /// substitution roles. Each matter type therefore costs one GET plus one table query.
        /// </summary>
        public async Task<MatterTypeDTO> GetMatterType(string accessToken, string matterTypeId)
        {
            try
            {
                // Quick fix due to AU user not being in same region (AU UI hitting eu users)
                if (_envCode == "au")
                {
                    var countryCode = GetCountryCodeFromToken(accessToken);
                    _envCode = !string.IsNullOrWhiteSpace(countryCode)
                      ? countryCode
                      : _envCode;
                }

                // Example: id "42" gives B + region + "/" + project +
                // "/Content/MatterTypes/42/scheme"; only the last segment differs from the
                // critical date scheme URL.
                var url = $"{_apiUrl}{_envCode}/{_projectId}/Content/MatterTypes/{matterTypeId}/scheme";

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(url)
                };
                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using var httpClient = new HttpClient();
                var response = await httpClient.SendAsync(request);
                var result = response.Content.ReadAsStringAsync().Result;

                // Enrichment runs only on success; the else branch throws with the status code and
                // body.
                if (response.IsSuccessStatusCode)
                {
                    // Get table ids
                    var resultObj = JObject.Parse(result);
                    // The matter type sits under the response's "data" property. If that property
                    // is absent, SelectToken returns null and ToString throws.
                    var data = resultObj.SelectToken("data").ToString();
                    var matterType = JsonConvert.DeserializeObject<MatterTypeDTO>(data);
                    // SubstitutionTables is held as raw JSON on the DTO, so it is converted to the
                    // typed form here and again below; each conversion reads the same JSON.
                    var tableIds = GetSubstitutionTableIds(matterType.SubstitutionTables.ToObject<SubstitutionTablesDTO>());

                    // Get table for all table ids
                    TableQueryDTO[] tables = await GetTables(accessToken, tableIds);

                    // Enrich matter type substitution table data with table names
                    SubstitutionTablesDTO matterTypeTableWithNames = EnrichSubstitutionTables(matterType.SubstitutionTables
                        .ToObject<SubstitutionTablesDTO>(), tables.ToArray());

                    // Insert updated substitution tables back into matter type
                    matterType.SubstitutionTables = JObject.FromObject(matterTypeTableWithNames);

                    // Each table entry now carries a TableName; entries whose table was not
                    // returned by the query carry an empty string.
                    return matterType;
                }
                else
                {
                    throw new ApplicationException($"Failed getting matter type {matterTypeId}. Call to RenraRia API failed - status code: {response.StatusCode} result: {result}");
                }
            }
            catch (Exception ex)
            {
                // Rethrows unchanged, so failures from GetTables arrive already wrapped as
                // ApplicationException.
                throw;
            }
        }

        /// <summary>
        /// Gathers the TableId of every table under the client, other side, other side solicitor
        /// and other side insurer roles. All four role properties must be present, since each one
        /// is converted without a null check.
        /// </summary>
        private static List<string> GetSubstitutionTableIds(SubstitutionTablesDTO substitutions)
        {
            var client = substitutions.Client.ToObject<SubstitutionTableDTO>();
            var otherSide = substitutions.OtherSide.ToObject<SubstitutionTableDTO>();
            var otherSideSolicitor = substitutions.OtherSideSolicitor.ToObject<SubstitutionTableDTO>();
            var otherSideInsurer = substitutions.OtherSideInsurer.ToObject<SubstitutionTableDTO>();

            var roles = new List<SubstitutionTableDTO>(new SubstitutionTableDTO[]
            {
                client,
                otherSide,
                otherSideSolicitor,
                otherSideInsurer
            });

            var tableIds = new List<string>();
            var tables = new List<MatterTypeTableDTO>();

            // Each role stores its tables as a JSON array; every element is converted to a typed
            // table entry so its id can be read.
            roles.ForEach(role =>
            {
                tables.AddRange(role.Tables.Select(t => t.ToObject<MatterTypeTableDTO>()));
            });

            tables.ForEach(table =>
            {
                tableIds.Add(table.TableId);
            });

            // Duplicates and empty ids are removed. Example: client ids "A" and "" with other-side
            // ids "A" and "B" give the list "A", "B".
            return tableIds.Distinct().Where(tableId => tableId != "").ToList();
        }

        // Enrich matter type substitution table data with table names
        private static SubstitutionTablesDTO EnrichSubstitutionTables(SubstitutionTablesDTO substitutions, IEnumerable<TableQueryDTO> allTables)
        {
            var client = substitutions.Client.ToObject<SubstitutionTableDTO>();
            var otherSide = substitutions.OtherSide.ToObject<SubstitutionTableDTO>();
            var otherSideSolicitor = substitutions.OtherSideSolicitor.ToObject<SubstitutionTableDTO>();
            var otherSideInsurer = substitutions.OtherSideInsurer.ToObject<SubstitutionTableDTO>();

            // Copied into a List so that each role can use List.Find for its lookups.
            var allTablesList = new List<TableQueryDTO>(allTables);

            return new SubstitutionTablesDTO()
            {
                Client = JObject.FromObject(EnrichSubstitutionTable(client, allTablesList)),
                OtherSide = JObject.FromObject(EnrichSubstitutionTable(otherSide, allTablesList)),
                OtherSideSolicitor = JObject.FromObject(EnrichSubstitutionTable(otherSideSolicitor, allTablesList)),
                OtherSideInsurer = JObject.FromObject(EnrichSubstitutionTable(otherSideInsurer, allTablesList))
            };
        }

        /// <summary>
        /// Looks up each table entry's id in the queried tables by linear search and sets its name.
        /// It returns a new role that carries only the enriched table array and the original
        /// Mandatory flag.
        /// </summary>
        private static SubstitutionTableDTO EnrichSubstitutionTable(SubstitutionTableDTO role, List<TableQueryDTO> allTablesList)
        {
            var tables = role.Tables.Select(t => t.ToObject<MatterTypeTableDTO>()).ToList();
            tables.ForEach(table =>
            {
                var tableQueryResult = allTablesList.Find(t => t.Id == table.TableId);
                // A table missing from the query results, for example one the token cannot access,
                // gets an empty name rather than null.
                table.TableName = tableQueryResult != null ? tableQueryResult.TableName : string.Empty;
            });

            return new SubstitutionTableDTO()
            {
                Tables = JArray.FromObject(tables),
                Mandatory = role.Mandatory
            };
        }

        /// <summary>
        /// Delegates to TokenService. A null or blank result makes every caller keep the current
        /// region.
        /// </summary>
        private static string GetCountryCodeFromToken(string accessToken)
        {
            return TokenService.GetCountryCodeFromToken(accessToken);
        }
    }
}
