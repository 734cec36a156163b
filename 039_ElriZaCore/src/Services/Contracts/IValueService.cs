/*
 * Declares a contract for reading values on behalf of a user. Paths are evaluated against a
 * DocumentBuilderContext one at a time or in lists, given either as plain strings or as
 * PathWithDefaultFileId. Sessions can be created, given documents and destroyed. Every member
 * except GetDefaultFileId and CreateContextFromDocumentBuilderContext is asynchronous.
 */
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Core.Services.Contracts
{
    public interface IValueService
    {
        string GetDefaultFileId(string defaultTableId, string defaultTableOrder);
        /// <summary>
        /// Callers that omit includeDocumentId pass false, the same default as
        /// CreateContextFromDocumentBuilderContext. The returned string has the type that
        /// DestroySession and AddDocument take as sessionId.
        /// </summary>
        Task<string> CreateSession(IUserInfo userInfo, DocumentBuilderContext dc, bool includeDocumentId = false);
        Task DestroySession(IUserInfo userInfo, string sessionId);
        Task<PathResult<JToken>> EvaluatePath(IUserInfo userInfo, string path, DocumentBuilderContext dc);
        Task<PathResult<JToken>[]> EvaluatePaths(IUserInfo userInfo, IList<string> paths, DocumentBuilderContext dc);
        /// <summary>
        /// Unlike EvaluatePaths, this also takes templateDataXml and returns an
        /// EvaluatePathsMatterValuesResponse instead of an array of PathResult.
        /// </summary>
        Task<EvaluatePathsMatterValuesResponse> GetValuesResponse(IUserInfo userInfo, IList<string> paths, DocumentBuilderContext dc, string templateDataXml);
        Task<PathResult<JToken>> EvaluatePath(IUserInfo userInfo, PathWithDefaultFileId path, DocumentBuilderContext dc);
        Task<PathResult<JToken>[]> EvaluatePaths(IUserInfo userInfo, IList<PathWithDefaultFileId> paths, DocumentBuilderContext dc);
        Task<EvaluatePathsMatterValuesResponse> GetValuesResponse(IUserInfo userInfo, IList<PathWithDefaultFileId> paths, DocumentBuilderContext dc, string templateDataXml);
        /// <summary>
        /// Returns plain strings keyed by string instead of PathResult wrappers.
        /// </summary>
        Task<Dictionary<string, string>> GetValuesDictionary(IUserInfo userInfo, IList<string> paths, DocumentBuilderContext dc);
        Task AddDocument(IUserInfo userInfo, string sessionId, string documentId, System.DateTime createDate, string documentNumber);
        Task<DocumentCalculationResult<JToken>> EvaluateDocumentCalculations(IUserInfo userInfo, string fnText, IList<object> parameters, DocumentBuilderContext dc);

        IContext CreateContextFromDocumentBuilderContext(IUserInfo userInfo, DocumentBuilderContext dc, bool includeDocumentId = false);
    }
}
