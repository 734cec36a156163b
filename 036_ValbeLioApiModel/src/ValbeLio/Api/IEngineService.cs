/*
 * Contract for an engine client whose calls all take a token and a totp string. CreateSession
 * takes an IContext and returns a string, and the other object, cached-value and
 * document-calculation calls take a session id string. Evaluation calls take an IContext directly,
 * so either SessionContext or SessionlessContext can be passed, and they return the typed result
 * wrappers. Lookups that turn field references into paths or table fields take neither a session
 * id nor a context.
 */
using ValbeLio.Api.Model;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ValbeLio.Api
{
    public interface IEngineService
    {
        Task AddObject( string sessionId, object obj, string token, string totp );
        /// <summary>
        /// Takes the ObjectType enum, whereas AddMainObjectCalcRequestBody carries the type as a
        /// string; Utils.GetObjecType converts an enum value into such a string.
        /// </summary>
        Task AddMainObject(  string sessionId, ObjectType type, object obj, string token, string totp );
        Task<string> CreateSession( IContext context, string token, string totp );
        Task DestroySession( string sessionId, string token, string totp );
        Task<string> InitDocumentCalculations( string sessionId, string documentId, string encodedCalculations, string token, string totp );
        Task<string> SetDocumentCalculation( string sessionId, string documentId, string fnText, string fnName, string token, string totp );
        Task<string> RemoveDocumentCalculation( string sessionId, string documentId, string fnName, string token, string totp );
        Task<T> GetCachedValue<T>( string sessionId, string key, string token, string totp );
        /// <summary>
        /// Both flags default to false, matching the defaults of
        /// GetExecutionContextObjectCalcRequestBody.
        /// </summary>
        Task<T> GetExecutionContextObject<T>( string sessionId, ObjectType objectType, string token, string totp, bool applyEventSource = false, bool enrichObjects = false );
        Task<T> UpdateExecutionContext<T>( string sessionId, object obj, string token, string totp );
        Task<T> NewObject<T>( string sessionId, ObjectType objectType, object options, string token, string totp );
        Task SetCachedValue<T>( string sessionId, string key, T valu, string token, string totp );
        Task SetDefaultFileId( string sessionId, string defaultFileId, string token, string totp );
        Task SetValue<T>( string sessionId, IFieldRef fieldRef, T value, string token, string totp );
        Task UpdateObject<T> ( string sessionId, T obj, string token, string totp );
        Task UpdateObjects<T> ( string sessionId, T[] objects, string token, string totp );
        Task RemoveObject( string sessionId, string objectId, string token, string totp );
        /// <summary>
        /// Returns a FieldResult, whose FieldRef string identifies the field that each result
        /// belongs to.
        /// </summary>
        Task<FieldResult<T>> EvaluateField<T>( IContext context, FieldDefinition fieldRef, bool includeFormatting, object parameters, string token, string totp );
        Task<FieldResult<T>[]> EvaluateFields<T>( IContext context, FieldDefinition[] fieldRefs, bool includeFormatting, object parameters, string token, string totp );
        /// <summary>
        /// The nullable flags let callers pass null instead of choosing true or false, unlike the
        /// plain bool flags on EvaluateObjectByIdCalcRequestBody.
        /// </summary>
        Task<ObjectResult<T>> EvaluateObjectById<T>( IContext context, string objectId, bool? includeCals, bool? includeDefaults, bool? isoDateFormat, string token, string totp );
        Task<ObjectByTableIdFileOrderResult<T>> EvaluateObjectByTableIdFileOrder<T>( IContext context, string tableId, int fileOrder, bool? includeCals, bool? includeDefaults, string token, string totp );
        /// <summary>
        /// The rootObjectId parameter corresponds to the ObjectId of EvaluatePathCalcRequestBody.
        /// </summary>
        Task<PathResult<T>> EvaluatePath<T>( IContext context, string path, string rootObjectId, bool? isoDateFormat, object parameters, string token, string totp );
        Task<PathResult<T>[]> EvaluatePaths<T>( IContext context, string[] paths, string rootObjectId, bool? isoDateFormat, object parameters, string token, string totp );
        Task<DocumentCalculationResult<T>> EvaluateDocumentCalculations<T>( IContext context, string fnText, object[] parameters, string token, string totp );
        /// <summary>
        /// Takes a matter id and no context, with a flag that selects whether fields are included.
        /// </summary>
        Task<T> GetMatterTables<T>( string matterId, bool includeFields, string token, string totp );
        Task<T> GetJsPath<T>( FieldDefinition fieldRef, string token, string totp );
        Task<T[]> GetJsPaths<T>( FieldDefinition[] fieldRefs, string token, string totp );
        /// <summary>
        /// Returns a single string, and the batch form returns a list of strings.
        /// </summary>
        Task<string> GetMergeFieldJsPath( DocMergeFieldReference fieldRef, string token, string totp );
        Task<List<string>> GetMergeFieldJsPaths( DocMergeFieldReference[] fieldRefs, string token, string totp );
        Task<TableField> GetMergeFieldTableField( DocMergeReference fieldRef, string token, string totp );
        Task<TableField[]> GetMergeFieldTableFields( DocMergeReference[] fieldRefs, string token, string totp );
        /// <summary>
        /// Read-only name of the implementing service.
        /// </summary>
        string EngineServiceName { get; }
    }
}
