/*
 * Implements ICalcApiService by forwarding each call to an IEngineService. Each call passes the
 * access token and a TOTP that ITokenService generates fresh for that call. It also builds
 * SessionlessContext objects from a token and matter or firm data. Path results are
 * post-processed: EvaluatePath turns raw JSON-like text into a plain merge-field string, and the
 * JS path methods set FileOrder to 1 for table "-3" and blank out "NotFoundError" results.
 */
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Utilities.Extensions;

namespace ElriZa.Services
{
    public class LocalCalcApiService : ICalcApiService
    {
        private readonly IEngineService _localCalcEngineService;
        private readonly ITokenService _tokenService;
        /// <summary>
        /// Fallback DefaultFileId in "tableId;order" form, used when no table id or order is
        /// supplied.
        /// </summary>
        private const string DEFAULT_FILE_ID_CLIENT = "3;1";

        public LocalCalcApiService(IEngineService engineService, ITokenService tokenService)
        {
            _localCalcEngineService = engineService;
            _tokenService = tokenService;
        }

        public async Task<FieldResult<JToken>> EvaluateField(string accessToken, FieldDefinition field, IContext context, JObject parameters)
        {
            // GenerateTOTP runs on every call, so each engine request carries its own code.
            return await _localCalcEngineService.EvaluateField<JToken>(context, field, false, parameters, accessToken, _tokenService.GenerateTOTP());
        }

        public async Task<FieldResult<JToken>[]> EvaluateFields(string accessToken, FieldDefinition[] fields, IContext context, JObject parameters)
        {
            return await _localCalcEngineService.EvaluateFields<JToken>(context, fields, false, parameters, accessToken, _tokenService.GenerateTOTP());
        }

        public async Task<string> EvaluatePath(string accessToken, string path, IContext context, JObject parameters)
        {
            PathResult<JToken> value =
                await _localCalcEngineService.EvaluatePath<JToken>(context, path, null, false, parameters, accessToken, _tokenService.GenerateTOTP());
            // Only the single-path call is cleaned up; EvaluatePaths returns its results
            // unchanged.
            return FixMergeFieldValue(value.Result.GetValue());
        }

        public async Task<PathResult<JToken>[]> EvaluatePaths(string accessToken, string[] paths, IContext context, JObject parameters,
                                                              string objectId = null)
        {
            return await _localCalcEngineService.EvaluatePaths<JToken>(context, paths, objectId, false, parameters, accessToken, _tokenService.GenerateTOTP());
        }

        public async Task<JArray> GetMatterTables(string accessToken, string matterId, bool includeFields)
        {
            return await _localCalcEngineService.GetMatterTables<JArray>(matterId, includeFields, accessToken, _tokenService.GenerateTOTP());
        }

        public IContext CreateSessionContext(string accessToken, string matterId, string defaultTableId, string defaultTableOrder, string documentId = "", string matterJson = "", string firmJson = "")
        {
            SessionlessContext context = new SessionlessContext();
            var userInfo = new UserInfoFromToken(accessToken);
            userInfo.TOTP = _tokenService.GenerateTOTP();
            context.Token = userInfo.AccessToken;
            // When matterJson is given, MatterId is cleared, so the context carries either the id
            // or the JSON but not both; FirmId follows the same rule with firmJson.
            context.MatterId = string.IsNullOrWhiteSpace(matterJson) ? matterId : string.Empty;
            context.FirmId = string.IsNullOrWhiteSpace(firmJson) ? userInfo.FirmId.ToString() : string.Empty;
            // Both parts are needed: "abc" and "2" give "abc;2", while an empty table id or order
            // gives "3;1".
            if (!string.IsNullOrEmpty(defaultTableId) && !string.IsNullOrEmpty(defaultTableOrder))
            {
                context.DefaultFileId = defaultTableId + ";" + defaultTableOrder;
            }
            else
            {
                context.DefaultFileId = DEFAULT_FILE_ID_CLIENT;
            }
            context.DocumentId = documentId;
            context.MatterJson = matterJson;
            context.FirmJson = firmJson;
            return context;
        }

        /// <summary>
        /// Maps an engine value to merge-field text. Null, "null" and "false" all become empty.
        /// Text that starts with "[" or "{" is returned unchanged. Anything else has its quotes and
        /// escape sequences resolved.
        /// </summary>
        private string FixMergeFieldValue(string value)
        {
            if (value == null) return string.Empty;
            if (value == "null") return string.Empty;
            if (value == "false") return string.Empty;
            // Assume that if its an array or an object that we don't need to escape TAB or New Lines etc.
            if (value.StartsWith("[") || value.StartsWith("{")) return value;
            if (value.StartsWith("ERROR:"))
            {
                // The error text is cleared, but processing continues on the empty string and
                // still ends in an empty result.
                value = "";
            }
            // It it starts with a ", it must be an unmatched " in the middle of the string, no tailing "
            if (value.StartsWith("\"") && !(value.Length > 1 && value.EndsWith("\"")))
            {
                value = "\\\"" + value.Substring(1, value.Length - 1);
            }
            // If it starts with " and ends with ", simple string, should work
            else
            {
                // Removes one quote at the start and one at the end, so the text "abc" in quotes
                // becomes abc.
                value = System.Text.RegularExpressions.Regex.Replace(value, "^\"|\"$", "");
            }
            // Escaped quotes are resolved first, then the backslash sequences for carriage return,
            // newline and tab.
            value = value.Replace("\\\"", "\"");
            value = value.Replace("\\r", "\r");
            value = value.Replace("\\n", "\n");
            value = value.Replace("\\t", "\t");
            value = value.Replace("\\u000b", "\n"); // escaped vertical tab, often used to represent a line break.
            value = value.Replace("\u000B", "\n"); // vertical tab
            value = value.Replace("\u000C", "\n"); // form feed
            return value;
        }

        public async Task<string> GetJsPath(string accessToken, FieldDefinition field)
        {
            // Table "-3" always uses FileOrder 1; the caller's FieldDefinition is changed in
            // place.
            field.FileOrder = field.TableId == "-3" ? 1 : field.FileOrder;
            return await _localCalcEngineService.GetJsPath<string>(field, accessToken, _tokenService.GenerateTOTP());
        }

        public async Task<string[]> GetJsPaths(string accessToken, FieldDefinition[] fields)
        {
            // The lambda changes the same FieldDefinition objects, and ToArray runs it before the
            // engine call.
            fields = fields.Select(field =>
            {
                field.FileOrder = field.TableId == "-3" ? 1 : field.FileOrder;
                return field;
            }).ToArray();

            return (await _localCalcEngineService.GetJsPaths<string>(fields, accessToken, _tokenService.GenerateTOTP())).Select(jsPath =>
            {
                // Any path containing "NotFoundError" becomes an empty string, so callers get one
                // entry per field either way.
                if (jsPath.Contains("NotFoundError"))
                {
                    jsPath = string.Empty;
                }
                return jsPath;
            }).ToArray();
        }
    }
}
