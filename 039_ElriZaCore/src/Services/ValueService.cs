/*
 * Turns a DocumentBuilderContext and the caller's IUserInfo into an engine context, then calls
 * IEngineService to create or destroy sessions, evaluate paths, run document calculations and add
 * a document object, always passing the caller's access token and TOTP. Every evaluation goes
 * through CreateContextFromDocumentBuilderContext, which builds a sessionless context when
 * dc.SessionId is empty and a session context otherwise. Path results become a path-to-text
 * dictionary that MatterTableEnoteMerger merges into the template XML, and their trace entries
 * become the list of available paths. Several methods change the caller's dc in place, clearing
 * MatterId or adding an atDate parameter.
 */
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using ElriZa.Utilities.Extensions;
using ElriZa.Utilities;

namespace ElriZa.Core.Services
{
    using ElriZa.Content.Enotes;
    using global::ElriZa.Core.Services.Contracts;
    using global::ValbeLio.Api.Model;

    public class ValueService : IValueService
    {
        private readonly ILogger<ValueService> _logger;

        private IEngineService _engineService;
        private const string DEFAULT_FILE_ID_CLIENT = "";

        public ValueService(ILogger<ValueService> logger, IEngineService engineService)
        {
            _logger = logger;
            _engineService = engineService;
        }

        /// <summary>
        /// Joins table id and order with a semicolon, e.g. "2" and "1" give "2;1"; if either is
        /// null or empty, DEFAULT_FILE_ID_CLIENT is returned instead, whatever the other holds.
        /// </summary>
        public string GetDefaultFileId(string defaultTableId, string defaultTableOrder)
        {
            if (!string.IsNullOrEmpty(defaultTableId) && !string.IsNullOrEmpty(defaultTableOrder))
            {
                return defaultTableId + ";" + defaultTableOrder;
            }
            return DEFAULT_FILE_ID_CLIENT;
        }

        public async Task<string> CreateSession(IUserInfo userInfo, DocumentBuilderContext dc, bool includeDocumentId = false)
        {
            _logger.LogDebug("Creating session - DefaultTableId:" + dc.DefaultTableId + ", DefaultTableOrder:" + dc.DefaultTableOrder);

            //MatterId should not be present if a MatterJson was provided
            if (!string.IsNullOrWhiteSpace(dc.MatterJson))
            {
                // This writes to the caller's dc, so MatterId stays cleared after the call
                // returns.
                dc.MatterId = string.Empty;
            }
            var context = CreateSessionContext(userInfo, dc, includeDocumentId);

            // Returns whatever session id the engine issues; DestroySession and AddDocument take
            // such an id later.
            return await _engineService.CreateSession(context, userInfo.AccessToken, userInfo.TOTP);
        }

        public async Task DestroySession(IUserInfo userInfo, string sessionId)
        {
            _logger.LogDebug("Destroying session " + sessionId);

            await _engineService.DestroySession(sessionId, userInfo.AccessToken, userInfo.TOTP);
        }

        private IContext CreateSessionContext(IUserInfo userInfo, DocumentBuilderContext dc, bool includeDocumentId = false)
        {
            _logger.LogDebug("Creating session context");
            
            // FirmId follows the same rule as MatterId: it is emptied when FirmJson is given,
            // otherwise it is the caller's firm Guid as text; PersonInstance comes from
            // ConvertPersonInstance and can throw for non-numeric input.
            SessionlessContext context = new SessionlessContext
            {
                Token = userInfo.AccessToken,
                MatterId = dc.MatterId,
                CardId = dc.CardId,
                FirmId = !string.IsNullOrWhiteSpace(dc.FirmJson) ? string.Empty : userInfo.FirmId.ToString(),
                DefaultFileId = GetDefaultFileId(dc.DefaultTableId, dc.DefaultTableOrder), // Version 2 API doesn't support DefaultFileId, so this is temporary
                MatterJson = dc.MatterJson,
                FirmJson = dc.FirmJson,
                Trace = dc.Trace,
                PersonInstance = ConvertPersonInstance(dc.DefaultPersonInstance),
            };

            // Both DocumentId and DocumentGUID receive the same dc.DocumentId, and only when the
            // caller asks for it; otherwise they keep the SessionlessContext defaults.
            if (includeDocumentId)
            {
                context.DocumentId = dc.DocumentId;
                context.DocumentGUID = dc.DocumentId;
            }

            return context;
        }

        private int ConvertPersonInstance(string personInstance)
        {
            if (!string.IsNullOrEmpty(personInstance))
            {
                // int.Parse throws a FormatException for text such as "first" and an
                // OverflowException past int range; "2" gives 2, while null or empty gives 0.
                return int.Parse(personInstance);
            }

            return 0;
        }
        
        public async Task<PathResult<JToken>> EvaluatePath(IUserInfo userInfo, string path, DocumentBuilderContext dc)
        {
            _logger.LogDebug("Getting a value from Calc API");

            IContext context = CreateContextFromDocumentBuilderContext(userInfo, dc);
            return await _engineService.EvaluatePath<JToken>(context, path, null, false, dc.Parameters, userInfo.AccessToken, userInfo.TOTP);
        }
        
        public async Task<PathResult<JToken>[]> EvaluatePaths(IUserInfo userInfo, IList<string> paths, DocumentBuilderContext dc)
        {
            _logger.LogDebug("Getting values from Calc API. Sessionless");

            // Every path must be non-null here, because StartsWith runs on each entry and null or
            // empty entries are dropped only afterwards.
            if (HasOfficeStatementSummaryApiTable(paths))
            {
                // The atDate key is added to the caller's Parameters object itself, so it
                // persists; when Parameters is null nothing is added.
                if (dc.Parameters != null && !dc.Parameters.ContainsKey("atDate"))
                {
                    dc.Parameters.Add("atDate", " ");
                }
            }

            IContext context = CreateContextFromDocumentBuilderContext(userInfo, dc);
            // Null and empty paths are skipped, so the result array can be shorter than the input
            // list.
            string[] pathArray = paths.Where(a => !string.IsNullOrEmpty(a)).ToArray();
            return await _engineService.EvaluatePaths<JToken>(context, pathArray, null, false, dc.Parameters, userInfo.AccessToken, userInfo.TOTP);
        }

        public async Task<PathResult<JToken>> EvaluatePath(IUserInfo userInfo, PathWithDefaultFileId path, DocumentBuilderContext dc)
        {
            _logger.LogDebug("Getting a value from Calc API");

            IContext context = CreateContextFromDocumentBuilderContext(userInfo, dc);
            // Equals is called on the path's id, so a null DefaultFileId throws; e.g. context id
            // "2;1" with path id "5;1" resets PersonInstance to 0.
            if (!path.DefaultFileId.Equals(context.DefaultFileId))
                context.PersonInstance = 0; // Reset back to 0 if a sheet other than the selected is requested
            return await _engineService.EvaluatePath<JToken>(context, path.JSPath, null, false, dc.Parameters, userInfo.AccessToken, userInfo.TOTP);
        }

        public async Task<PathResult<JToken>[]> EvaluatePaths(IUserInfo userInfo, IList<PathWithDefaultFileId> paths, DocumentBuilderContext dc)
        {
            var results = new List<PathResult<JToken>>();
            
            _logger.LogDebug("Getting values from Calc API. Sessionless");

            if (HasOfficeStatementSummaryApiTable(paths.Select(p => p.JSPath).ToList()))
            {
                if (dc.Parameters != null && !dc.Parameters.ContainsKey("atDate"))
                {
                    dc.Parameters.Add("atDate", " ");
                }
            }

            IContext context = CreateContextFromDocumentBuilderContext(userInfo, dc);

            // Paths on the context's own file id or on "-3;1" or "2;1" are evaluated together with
            // the person instance from dc; e.g. context "7;1" with paths on "7;1", "4;2" and "2;1"
            // sends the first and third in this call and the second in the later one.
            string[] defaultFileIds = { context.DefaultFileId, "-3;1", "2;1" };
            PathWithDefaultFileId[] pathsMatchingDefaultFileId = paths.Where(path => defaultFileIds.Contains(path.DefaultFileId)).ToArray();
            var pathArray = pathsMatchingDefaultFileId.Select(p => p.JSPath).ToArray();
            if (pathArray.Count() > 0)
            {
                var matterPartyTableResults = await _engineService.EvaluatePaths<JToken>(context, pathArray, null, false, dc.Parameters, userInfo.AccessToken, userInfo.TOTP);
                results.AddRange(matterPartyTableResults);
            }

            // PathWithDefaultFileId does not override Equals, so Except compares references; it
            // also returns distinct elements, so one instance listed twice is evaluated once.
            string[] otherPaths = paths.Except(pathsMatchingDefaultFileId).Select(p => p.JSPath).ToArray();
            if (otherPaths.Count() > 0)
            {
                // The same context object is reused, so this reset has to come after the first
                // call; results come back grouped rather than in input order, and unlike the
                // string overload empty paths are not filtered.
                context.PersonInstance = 0; // Reset back to 0 since we are switching tables
                var otherResults = await _engineService.EvaluatePaths<JToken>(context, otherPaths, null, false, dc.Parameters, userInfo.AccessToken, userInfo.TOTP);
                results.AddRange(otherResults);
            }

            return results.ToArray();
        }

        /// <summary>
        /// In the session branch only the session id, default file id, person instance and document
        /// ids are set, and Trace is forced to true; token, matter, card and firm fields are not
        /// set. The sessionless branch clears MatterId on the caller's dc the same way
        /// CreateSession does.
        /// </summary>
        public IContext CreateContextFromDocumentBuilderContext(IUserInfo userInfo, DocumentBuilderContext dc, bool includeDocumentId = false)
        {
            IContext context;

            if(string.IsNullOrEmpty(dc.SessionId))
            {
                //MatterId should not be present if a MatterJson was provided
                if (!string.IsNullOrWhiteSpace(dc.MatterJson))
                {
                    dc.MatterId = string.Empty;
                }
                context = CreateSessionContext(userInfo, dc, includeDocumentId);
            }
            else
            {
                context = new SessionContext
                {
                    SessionId = dc.SessionId,
                    DefaultFileId = GetDefaultFileId(dc.DefaultTableId, dc.DefaultTableOrder), // Version 2 API doesn't support DefaultFileId, so this is temporary
                    Trace = true,
                    PersonInstance = ConvertPersonInstance(dc.DefaultPersonInstance),
                    DocumentId = includeDocumentId ? dc.DocumentId : string.Empty,
                    DocumentGUID = includeDocumentId ? dc.DocumentId : string.Empty
                };
            }

            return context;
        }

        public async Task<DocumentCalculationResult<JToken>> EvaluateDocumentCalculations(IUserInfo userInfo, string fnText, IList<object> parameters, DocumentBuilderContext dc)
        {
            _logger.LogDebug("Evaluating function using Calc API. Sessionless");

            IContext context = CreateContextFromDocumentBuilderContext(userInfo, dc);
            // The parameters list is copied to an array, so a null list throws before the engine
            // is called.
            return await _engineService.EvaluateDocumentCalculations<JToken>(context, fnText, parameters.ToArray(), userInfo.AccessToken, userInfo.TOTP);
        }

        private bool HasOfficeStatementSummaryApiTable(IList<string> paths)
        {
            // The prefix test is case-sensitive, so "apitables.OfficeStatementSummary..." does not
            // trigger the atDate default.
            return paths.Any(a => a.StartsWith("apiTables.OfficeStatementSummary"));
        }

        public async Task<EvaluatePathsMatterValuesResponse> GetValuesResponse(IUserInfo userInfo, IList<string> paths, DocumentBuilderContext dc, string templateDataXml)
        {
            var calcApiResponses = await EvaluatePaths(userInfo, paths, dc);
            var response = new EvaluatePathsMatterValuesResponse();
            var matterTableEnoteMerger = new MatterTableEnoteMerger();

            // merge API values into Enotes on the template
            var enoteAnswerValues = ToDictionary(calcApiResponses);
            // The same dictionary passed to Merge is returned as MatterValues, so the response
            // holds it as it stands after merging.
            matterTableEnoteMerger.Merge(templateDataXml, enoteAnswerValues);

            response.MatterValues = enoteAnswerValues;
            response.AvailablePaths = GetAvailablePaths(calcApiResponses);
            return response;
        }

        public async Task<EvaluatePathsMatterValuesResponse> GetValuesResponse(IUserInfo userInfo, IList<PathWithDefaultFileId> paths, DocumentBuilderContext dc, string templateDataXml)
        {
            // Identical to the string overload except that paths are evaluated in the file-id
            // groups of the other EvaluatePaths.
            var calcApiResponses = await EvaluatePaths(userInfo, paths, dc);
            var response = new EvaluatePathsMatterValuesResponse();
            var matterTableEnoteMerger = new MatterTableEnoteMerger();

            // merge API values into Enotes on the template
            var enoteAnswerValues = ToDictionary(calcApiResponses);
            matterTableEnoteMerger.Merge(templateDataXml, enoteAnswerValues);

            response.MatterValues = enoteAnswerValues;
            response.AvailablePaths = GetAvailablePaths(calcApiResponses);
            return response;
        }

        /// <summary>
        /// Returns only the cleaned path values, with no template merge and no trace collection.
        /// </summary>
        public async Task<Dictionary<string, string>> GetValuesDictionary(IUserInfo userInfo, IList<string> paths, DocumentBuilderContext dc)
        {
            var values = await EvaluatePaths(userInfo, paths, dc);
            return ToDictionary(values);
        }

        private Dictionary<string, string> ToDictionary(PathResult<JToken>[] values)
        {
            var dictionary = new Dictionary<string, string>();

            foreach (var response in values)
            {
                // the calc api can return duplicates for a given path. filter them out here.
                if (dictionary.ContainsKey(response.Path))
                {
                    // The first result for a path wins; later duplicates are neither cleaned nor
                    // logged.
                    continue;
                }

                var value = CleanUpValue(response.Result.ConvertToString());
                dictionary.Add(response.Path, value);

                // A failed result still keeps its converted value in the dictionary; its error is
                // only written at debug level.
                if (response.Status != "ok")
                {
                    _logger.LogDebug(response.Error?.ToString());
                }
            }

            return dictionary;
        }

        private string CleanUpValue(string value)
        {
            var valueToCheck = value;
            valueToCheck = valueToCheck.Replace("\u000B", System.Environment.NewLine);
            valueToCheck = valueToCheck.Replace(@"\u000b", @"\r\n");  // Encoded in JSON \\u000b
            valueToCheck = valueToCheck.Replace("\u000C", System.Environment.NewLine);

            return valueToCheck;
        }

        private List<string> GetAvailablePaths(PathResult<JToken>[] values)
        {
            // Stays null, not an empty list, when values is null or no result carries a Trace;
            // otherwise trace paths are collected once each in first-seen order.
            List<string> availablePaths = null;

            if (values != null)
            {
                foreach (var response in values)
                {
                    if (response.Trace != null)
                    {
                        if (availablePaths == null)
                            availablePaths = new List<string>();

                        foreach (var path in response.Trace)
                        {
                            if (!availablePaths.Contains(path))
                                availablePaths.Add(path);
                        }
                    }
                }
            }

            return availablePaths;
        }

        public async Task AddDocument(IUserInfo userInfo, string sessionId, string documentId, DateTime createDate, string documentNumber)
        {
            _logger.LogDebug("Add document to Calc-API");

            // The anonymous object's member names become the JSON property names documentId,
            // createDate and documentNumber.
            var documentData =  new
            {
                documentId = documentId,
                createDate = createDate,
                documentNumber = documentNumber
            };

            var jsonObject = JObject.FromObject(documentData);

            // The document is added to the given session as an ObjectType.Document main object;
            // the session id can be one returned by CreateSession.
            await _engineService.AddMainObject(sessionId, ObjectType.Document, jsonObject, userInfo.AccessToken, userInfo.TOTP);
        }
    }
}
