/*
 * Wraps the Schema API's HTTP endpoints for tables, layouts, merge fields, field dependencies,
 * critical date schemes and matter types behind ISchemaApiService. Every call builds its URI by
 * appending a relative path to the base URI the resolver returns for the access token. Each call
 * sends that same token as a Bearer header on a fresh HttpClient and reads the body as a string.
 * On a success status most methods unwrap the JSON data property before deserializing; on any
 * other status every method throws an ApplicationException with the status code and the raw body.
 * GetMatterType is the one composite path: it loads the matter type, gathers table ids from its
 * four substitution roles, fetches those tables in a second call, and writes their names back into
 * the roles.
 */
using ElriZa.Core.Config;
using ElriZa.Core.DTOs;
using ElriZa.Core.Services;
using ElriZa.WriteBack.DTOs;
using ElriZa.WriteBack.Services.Contracts;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace ElriZa.WriteBack.Services
{
    /// <summary>
    /// Holds no per-request state; each method creates and disposes its own request client, so
    /// calls do not depend on one another or on call order.
    /// </summary>
    public class SchemaApiService : ISchemaApiService
    {
        /// <summary>
        /// Read only by GetLayout, which takes the region query value from it.
        /// </summary>
        private readonly IOptions<ApiSettings> _apiSettings;
        /// <summary>
        /// Supplies the base URI for each request from the access token; its result is concatenated
        /// directly with paths such as api/tables/, so it must end with a separator for the
        /// combined URI to be valid.
        /// </summary>
        private readonly ISchemaApiUriResolver _schemaApiUriResolver;

        /// <summary>
        /// Both dependencies are stored as given; nothing is resolved or contacted until a method
        /// runs.
        /// </summary>
        public SchemaApiService(IOptions<ApiSettings> apiSettings, ISchemaApiUriResolver schemaApiUriResolver)
        {
            _apiSettings = apiSettings;
            _schemaApiUriResolver = schemaApiUriResolver;
        }

        /// <summary>
        /// Every request method calls this first, so the token decides which API base that single
        /// call goes to.
        /// </summary>
        public string GetSchemaApiUri(string token)
        {
            return _schemaApiUriResolver.GetSchemaApiUri(token);
        }

        /// <summary>
        /// Sends the ids as one tableId[] parameter and deserializes the whole body as a list
        /// without unwrapping data, unlike the List&lt;string&gt; overload below. A caller holding
        /// a List&lt;string&gt; binds to that other overload, because an exact parameter type is
        /// preferred over the conversion to IList&lt;string&gt;.
        /// </summary>
        public async Task<IList<TableDTO>> GetTables(string accessToken, IList<string> ids)
        {
            try
            {
                // For ids ["T1","T2"] this gives "T1,T2", so the query ends tableId[]=T1,T2; an
                // empty list leaves tableId[]= with no value.
                var commaSeparatedIds = string.Join(",", ids);
                string uri = GetSchemaApiUri(accessToken) + "api/tables/query?tableId[]=" + commaSeparatedIds;

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                // The same token that chose the base URI also authorizes the request.
                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    // The body is read before the status check so that the failure message below
                    // can include it.
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        return JsonConvert.DeserializeObject<List<TableDTO>>(responseJson);
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting tables. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                // A bare throw rethrows the original exception with its stack trace, so URI
                // format, network and JSON errors reach the caller unchanged; the same holds for
                // the other methods.
                throw;
            }
        }

        public async Task<LayoutDTO> GetLayout(string accessToken, string tableId, string matterTypeId, string matterState)
        {
            try
            {
                // Region comes from configuration while matter type and state come from the
                // caller; for table T, matter type M and state S the path is
                // api/tables/T/layout?region=<configured region>&matterTypeId=M&state=S.
                string uri = GetSchemaApiUri(accessToken) + "api/tables/" + tableId + "/layout?region=" + _apiSettings.Value.Region + "&matterTypeId=" + matterTypeId + "&state=" + matterState;

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        // The layout sits under the response's data property; if that property is
                        // absent, SelectToken returns null and the ToString call throws a
                        // NullReferenceException instead of an ApplicationException, and the same
                        // applies to every method that unwraps data.
                        return JsonConvert.DeserializeObject<LayoutDTO>(JObject.Parse(responseJson).SelectToken("data").ToString());
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting layout. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Queries by class name and returns only the first table of the data array; further
        /// matches are ignored.
        /// </summary>
        public async Task<TableDTO> GetTableByClassName(string accessToken, string className)
        {
            try
            {
                // The class name is appended to the query exactly as given, for example
                // className=Matter.
                string uri = GetSchemaApiUri(accessToken) + "api/tables/query?className=" + className;

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        // Here data is expected to be an array of tables; an empty or null result
                        // leads to the ApplicationException below, which carries the raw body.
                        var tablesArray = JsonConvert.DeserializeObject<TableDTO[]>(JObject.Parse(responseJson).SelectToken("data").ToString());

                        if (tablesArray != null && tablesArray.Length > 0)
                            return tablesArray[0];
                        else
                            throw new ApplicationException("Failed getting table " + className + ". Call to Schema API returned " + responseJson);
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting table {className}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fetches a single table from its own resource path and unwraps data into one TableDTO.
        /// </summary>
        public async Task<TableDTO> GetTable(string accessToken, string tableId)
        {
            try
            {
                string uri = GetSchemaApiUri(accessToken) + "api/tables/" + tableId;

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        return JsonConvert.DeserializeObject<TableDTO>(JObject.Parse(responseJson).SelectToken("data").ToString());
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting table {tableId}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// GetMatterType binds here because it passes a List&lt;string&gt;; this overload queries
        /// with id[] rather than tableId[] and unwraps data into an array.
        /// </summary>
        public async Task<TableDTO[]> GetTables(string accessToken, List<string> tableIds)
        {
            try
            {
                // For ids ["A","B"] the query ends id[]=A,B.
                var tableIdsQuery = string.Join(",", tableIds);

                string uri = GetSchemaApiUri(accessToken) + "api/tables/query?id[]=" + tableIdsQuery;

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        return JsonConvert.DeserializeObject<TableDTO[]>(JObject.Parse(responseJson).SelectToken("data").ToString());
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting tables {tableIdsQuery}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Get the table fields data from the Schema API using the provided access token and field paths.
        /// Example field path: { tableId: "DEFAULT__MATTER", fieldId: "MATTER__MATTERNUMBER" }
        /// </summary>
        /// <param name="accessToken">The access token for authorization.</param>
        /// <param name="fieldPaths">The field paths to retrieve.</param>
        /// <returns>The table fields data.</returns>
        public async Task<SchemaApiResponse<TableFieldResult>> GetTableFields(string accessToken, IEnumerable<object> fieldPaths)
        {
            try
            {
                // The merge-field endpoint takes its input in the body, so the URI carries no
                // query parameters.
                string uri = GetSchemaApiUri(accessToken) + "api/mergefield/tablefields";

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Post;
                // Each field path object becomes one element of a JSON array in the POST body,
                // sent as UTF-8 with an application/json content type.
                request.Content = new StringContent(JsonConvert.SerializeObject(fieldPaths), Encoding.UTF8, "application/json");

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        // The whole body, not only data, is mapped onto
                        // SchemaApiResponse<TableFieldResult>, so that wrapper type has to match
                        // the top-level response shape.
                        return JsonConvert.DeserializeObject<SchemaApiResponse<TableFieldResult>>(responseJson);
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting table fields {fieldPaths}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Retrieves the field dependencies from the schema API.
        /// </summary>
        /// <param name="accessToken">The access token for authentication.</param>
        /// <param name="fieldAndTableIds">An array of field and table IDs.</param>
        /// <returns>The field dependencies as a dynamic object.</returns>
        public async Task<dynamic> GetFieldDependencies(string accessToken, IEnumerable<object> fieldAndTableIds)
        {
            try
            {
                string uri = GetSchemaApiUri(accessToken) + "api/fields/dependencies";

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Post;
                // Same POST pattern as GetTableFields: the ids are serialized as a JSON array
                // body.
                request.Content = new StringContent(JsonConvert.SerializeObject(fieldAndTableIds), Encoding.UTF8, "application/json");

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        // Deserializing to dynamic with Json.NET yields a JToken tree of the
                        // entire body, including any data wrapper, so callers read it by property
                        // name with no compile-time checks.
                        return JsonConvert.DeserializeObject<dynamic>(responseJson);
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting field dependencies {fieldAndTableIds}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Sends the same id[] request as the List&lt;string&gt; GetTables overload but accepts any
        /// sequence of ids and has no try block; failures still propagate to the caller.
        /// </summary>
        public async Task<IEnumerable<TableDTO>> Query(string accessToken, IEnumerable<string> tableIds)
        {
            string tableIdQuery = string.Join(",", tableIds);
            string uri = GetSchemaApiUri(accessToken) + "api/tables/query?id[]=" + tableIdQuery;

            var request = new HttpRequestMessage
            {
                RequestUri = new Uri(uri)
            };

            request.Headers.Add("Authorization", "Bearer " + accessToken);
            request.Method = HttpMethod.Get;

            using (var httpClient = new HttpClient())
            {
                var response = await httpClient.SendAsync(request);
                var responseJson = response.Content.ReadAsStringAsync().Result;

                if (response.IsSuccessStatusCode)
                {
                    return JsonConvert.DeserializeObject<IEnumerable<TableDTO>>(JObject.Parse(responseJson).SelectToken("data").ToString());
                }
                else
                {
                    throw new ApplicationException($"Failed getting tables query {tableIdQuery}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                }
            }
        }

        /// <summary>
        /// Retrieves the critical dates scheme for a specific matter type from the schema API.
        /// </summary>
        /// <param name="accessToken">The access token for authentication.</param>
        /// <param name="matterTypeId">The ID of the matter type.</param>
        /// <returns>The critical dates scheme as a dynamic object.</returns>
        public async Task<IEnumerable<dynamic>> GetCriticalDatesScheme(string accessToken, string matterTypeId)
        {
            try
            {
                // Builds api/mattertypes/{matterTypeId}/criticaldatescheme from the caller's id.
                string uri = GetSchemaApiUri(accessToken) + "api/mattertypes/" + matterTypeId + "/criticaldatescheme";

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        // Only the criticalDates array inside data is returned, each element as a
                        // dynamic JToken; everything else in the scheme object is dropped.
                        return JsonConvert.DeserializeObject<IEnumerable<dynamic>>(JObject.Parse(responseJson).SelectToken("data.criticalDates").ToString());
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting critical dates scheme for matter type {matterTypeId}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Retrieves the matter type for the specified matter type ID.
        /// </summary>
        /// <param name="accessToken">The access token for authentication.</param>
        /// <param name="matterTypeId">The ID of the matter type to retrieve.</param>
        /// <returns>The matter type DTO.</returns>
        public async Task<MatterTypeDTO> GetMatterType(string accessToken, string matterTypeId)
        {
            try
            {
                string uri = GetSchemaApiUri(accessToken) + "api/mattertypes/" + matterTypeId;

                var request = new HttpRequestMessage
                {
                    RequestUri = new Uri(uri)
                };

                request.Headers.Add("Authorization", "Bearer " + accessToken);
                request.Method = HttpMethod.Get;

                using (var httpClient = new HttpClient())
                {
                    var response = await httpClient.SendAsync(request);
                    var responseJson = response.Content.ReadAsStringAsync().Result;

                    if (response.IsSuccessStatusCode)
                    {
                        // The enrichment below makes a second Schema API round trip, so a failure
                        // there surfaces from this method with the GetTables failure message.
                        var jsonString = JObject.Parse(responseJson).SelectToken("data").ToString();
                        //matter type without table names
                        var matterType = JsonConvert.DeserializeObject<MatterTypeDTO>(jsonString);
                        // use the substitution role table ids to call get tables in schema API
                        var substitutionTableIds = GetSubstitutionTableIds(matterType.SubstitutionTables.ToObject<SubstitutionTablesDTO>());
                        // substitutionTableIds is a List<string>, so this binds to the id[]
                        // overload that returns a TableDTO[] read from data; an empty id list
                        // still sends the request with an empty id[] value.
                        var tables = await GetTables(accessToken, substitutionTableIds);

                        //add the table names from the tables array to the substitution tables
                        var enriched = EnrichSubstitutionTables(matterType.SubstitutionTables.ToObject<SubstitutionTablesDTO>(), tables.ToArray());
                        // SubstitutionTables is replaced by a new JObject built from the enriched
                        // DTO, so the token read from the response is no longer used.
                        matterType.SubstitutionTables = JObject.FromObject(enriched);

                        return matterType;
                    }
                    else
                    {
                        throw new ApplicationException($"Failed getting matter type {matterTypeId}. Call to Schema API failed - status code: {response.StatusCode} result: {responseJson}");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Collects the table ids of all substitution roles (client, other side, other side solicitor and other side insurer).
        /// </summary>
        /// <param name="substitutions">The substitution tables of the matter type.</param>
        /// <returns>The distinct, non-empty table ids.</returns>
        private List<string> GetSubstitutionTableIds(SubstitutionTablesDTO substitutions)
        {
            // All four role tokens and their Tables arrays must be present; a missing role or
            // Tables value makes this method throw before any ids are collected.
            var clientSubstitutions = substitutions.Client.ToObject<SubstitutionTableDTO>();
            var otherSideSubstitutions = substitutions.OtherSide.ToObject<SubstitutionTableDTO>();
            var otherSideSolicitorSubstitutions = substitutions.OtherSideSolicitor.ToObject<SubstitutionTableDTO>();
            var otherSideInsurerSubstitutions = substitutions.OtherSideInsurer.ToObject<SubstitutionTableDTO>();

            var roles = new List<SubstitutionTableDTO>
            {
                clientSubstitutions,
                otherSideSubstitutions,
                otherSideSolicitorSubstitutions,
                otherSideInsurerSubstitutions
            };

            var tableIds = new List<string>();
            // Holds the table entries of every role in role order, client first, before their ids
            // are taken.
            var tables = new List<MatterTypeTableDTO>();

            //loop through roles to get the tables for each role
            roles.ForEach(role =>
            {
                //get the tables for the role
                tables.AddRange(role.Tables.Select(t => t.ToObject<MatterTypeTableDTO>()));
            });

            //add the table ids to the list
            tables.ForEach(table =>
            {
                tableIds.Add(table.TableId);
            });

            //filter any empty strings and return the list
            return tableIds.Distinct().Where(tableId => tableId != "").ToList();
        }

        /// <summary>
        /// Enriches the substitution tables with table name.
        /// </summary>
        /// <param name="substitutions">The substitution tables DTO containing the client, other side, other side solicitor and other side insurer substitutions.</param>
        /// <param name="allTables">The array of TableDTO representing all tables.</param>
        /// <returns>A new SubstitutionTablesDTO whose tables carry their table names.</returns>
        private SubstitutionTablesDTO EnrichSubstitutionTables(SubstitutionTablesDTO substitutions, TableDTO[] allTables)
        {
            // Reads the four roles from the same substitution tokens that GetSubstitutionTableIds
            // read, so both see the same table lists.
            var clientSubstitutions = substitutions.Client.ToObject<SubstitutionTableDTO>();
            var otherSideSubstitutions = substitutions.OtherSide.ToObject<SubstitutionTableDTO>();
            var otherSideSolicitorSubstitutions = substitutions.OtherSideSolicitor.ToObject<SubstitutionTableDTO>();
            var otherSideInsurerSubstitutions = substitutions.OtherSideInsurer.ToObject<SubstitutionTableDTO>();

            // Copied into a List so EnrichSubstitutionTable can search it with List.Find.
            var allTablesList = new List<TableDTO>(allTables);

            // A new DTO is returned and the input is left unchanged; each role is turned back into
            // a JObject so the result keeps the same JToken-typed shape as the input.
            return new SubstitutionTablesDTO
            {
                Client = JObject.FromObject(EnrichSubstitutionTable(clientSubstitutions, allTablesList)),
                OtherSide = JObject.FromObject(EnrichSubstitutionTable(otherSideSubstitutions, allTablesList)),
                OtherSideSolicitor = JObject.FromObject(EnrichSubstitutionTable(otherSideSolicitorSubstitutions, allTablesList)),
                OtherSideInsurer = JObject.FromObject(EnrichSubstitutionTable(otherSideInsurerSubstitutions, allTablesList))
            };
        }

        /// <summary>
        /// Matches each table of the role to a fetched table by comparing TableDTO.Id with TableId;
        /// the returned role carries only Tables and Mandatory.
        /// </summary>
        private SubstitutionTableDTO EnrichSubstitutionTable(SubstitutionTableDTO role, List<TableDTO> allTablesList)
        {
            // Tables are converted to typed objects so that TableName can be set, and are
            // serialized back to a JArray below.
            var tables = role.Tables.Select(t => t.ToObject<MatterTypeTableDTO>()).ToList();

            tables.ForEach(table =>
            {
                // Find returns the first match or null; with fetched tables
                // [{Id:"A",TableName:"N1"}], TableId "A" gets "N1" and TableId "Z" gets an empty
                // name, so TableName is never null after this step.
                var match = allTablesList.Find(t => t.Id == table.TableId);
                table.TableName = match != null ? match.TableName : "";
            });
            return new SubstitutionTableDTO
            {
                Tables = JArray.FromObject(tables),
                Mandatory = role.Mandatory,
            };
        }
    }
}
