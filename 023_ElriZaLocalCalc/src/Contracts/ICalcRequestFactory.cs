using ElriZa.LocalCalc.Model;
using ValbeLio.Api.Model;

namespace ElriZa.LocalCalc.Contracts
{
    public interface ICalcRequestFactory
    {
        CalcRequest GetCreateSessionRequest(string clientId, string token, IContext context, string userAgent, string leapDataType);
        CalcRequest GetDestroySessionRequest(string clientId, string token, string sessionId, string userAgent, string leapDataType);
        CalcRequest GetEvaluateFieldRequest(string clientId, string token, IContext context, FieldDefinition fieldRef, bool includeFormatting, object parameters, string userAgent, string leapDataType);
        CalcRequest GetEvaluateFieldsRequest(string clientId, string token, IContext context, FieldDefinition[] fieldRefs, bool includeFormatting, object parameters, string userAgent, string leapDataType);
        CalcRequest GetEvaluateObjectByIdRequest(string clientId, string token, IContext context, string objectId, bool? includeCalcs, bool? includeDefaults, bool? isoDateFormat, string userAgent, string leapDataType);
        CalcRequest GetEvaluateObjectByTableIdFileOrderRequest(string clientId, string token, IContext context, string tableId, int fileOrder, bool? includeCalcs, bool? includeDefaults, string userAgent, string leapDataType);
        CalcRequest GetEvaluatePathRequest(string clientId, string token, IContext context, string path, string rootObjectId, bool? isoDateFormat, object parameters, string userAgent, string leapDataType);
        CalcRequest GetEvaluatePathsRequest(string clientId, string token, IContext context, string[] paths, string rootObjectId, bool? isoDateFormat, object parameters, string userAgent, string leapDataType);
        CalcRequest GetSetupRequest(string clientId, string token, string region, string env, string brand, string classPath, string userAgent, string leapDataType);
        CalcRequest GetCachedValueRequest(string clientId, string token, string sessionId, string key, string userAgent, string leapDataType);
        CalcRequest GetExecutionContextObjectRequest(string clientId, string token, string sessionId, ObjectType objectType, string userAgent, string leapDataType, bool applyEventSource = false, bool enrichObjects = false);
        CalcRequest GetNewObjectRequest(string clientId, string token, string sessionId, ObjectType objectType, object options, string userAgent, string leapDataType);
        CalcRequest GetRemoveObjectRequest(string clientId, string token, string sessionId, string objectId, string userAgent, string leapDataType);
        CalcRequest GetSetCachedValueRequest<T>(string clientId, string token, string sessionId, string key, T value, string userAgent, string leapDataType);
        CalcRequest GetSetValueRequest<T>(string clientId, string token, string sessionId, IFieldRef fieldRef, T value, string userAgent, string leapDataType);
        CalcRequest GetUpdateObjectRequest<T>(string clientId, string token, string sessionId, T obj, string userAgent, string leapDataType);
        CalcRequest GetUpdateObjectsRequest<T>(string clientId, string token, string sessionId, T[] objects, string userAgent, string leapDataType);
        CalcRequest GetAddMainObjectRequest(string clientId, string token, string sessionId, ObjectType objectType, object obj, string userAgent, string leapDataType);
        CalcRequest GetAddObjectRequest(string clientId, string token, string sessionId, object obj, string userAgent, string leapDataType);
        CalcRequest GetEvaluateDocumentCalculationsRequest(string clientId, string token, IContext context, string fnText, object[] parameters, string userAgent, string leapDataType);
        CalcRequest GetMatterTablesRequest(string clientId, string token, string matterId, bool includeFields, string userAgent, string leapDataType);
        CalcRequest GetJsPathRequest(string clientId, string token, FieldDefinition fieldRef, string userAgent, string leapDataType);
        CalcRequest GetJsPathsRequest(string clientId, string token, FieldDefinition[] fieldRefs, string userAgent, string leapDataType);
        CalcRequest GetInitCalculationsRequest(string clientId, string token, string sessionId, string documentId, string encodedCalculations, string userAgent, string leapDataType);
        CalcRequest GetSetCalculationRequest(string clientId, string token, string sessionId, string documentId, string fnText, string fnName, string userAgent, string leapDataType);
        CalcRequest GetRemoveCalculationRequest(string clientId, string token, string sessionId, string documentId, string fnName, string userAgent, string leapDataType);
    }
}
