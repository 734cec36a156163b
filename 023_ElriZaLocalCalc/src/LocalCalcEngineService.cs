/*
 * Implements the engine service by building each request with the injected request factory and
 * handing it to one communicator chosen at construction. Each request built here carries the fixed
 * client id, the user agent made from the application version, and the caller's token and TOTP
 * values. Calls that return nothing still await a string reply and drop it. They therefore finish
 * only when the communicator's task does, and its errors reach the caller.
 */
using ElriZa.LocalCalc.Contracts;
using ElriZa.LocalCalc.Model;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.LocalCalc
{
	public class LocalCalcEngineService : IEngineService
	{
		/// <summary>
		/// Passed as the client id to every request builder; fixed rather than configurable.
		/// </summary>
		private readonly string _clientId;
		/// <summary>
		/// Built once in the constructor. A version of 1.2 gives "auto 1.2 calc", and a null
		/// version gives "auto  calc" with two spaces, since string concatenation treats null as
		/// empty.
		/// </summary>
		private readonly string _userAgent;
		private readonly ICalcServiceCommunicator _calcServiceCommunicator;
		private readonly ICalcRequestFactory _calcRequestFactory;
		/// <summary>
		/// Kept so EngineServiceName can read the pipe name. The communicator, by contrast, is
		/// resolved once and is not replaced if Pipe changes later.
		/// </summary>
		private readonly ServiceOptions _options;

		/// <summary>
		/// options must not be null, because its version and pipe are read immediately. The factory
		/// decides which communicator each service type maps to.
		/// </summary>
		public LocalCalcEngineService(ServiceOptions options, CalcServiceCommunicatorFactory factory, ICalcRequestFactory calcRequestFactory)
		{
			_clientId = "automation";
			_userAgent = "auto " + options.ApplicationVersion + " calc";
			_calcRequestFactory = calcRequestFactory;
			_options = options;

			// A blank pipe selects the file-based communicator and a set pipe the pipe communicator
			// of that name.
			var serviceType = string.IsNullOrWhiteSpace(options.Pipe) ? ServiceType.FileBased : ServiceType.NamedPipe;
			// A whitespace-only pipe counts as blank and selects the file-based type. The raw pipe
			// value is still handed to Resolve in both cases.
			_calcServiceCommunicator = factory.Resolve(serviceType, options.Pipe);
		}
		#region Properties
		public string EngineServiceName
		{
			get
			{
				// Uses the same IsNullOrWhiteSpace test as the constructor, so the name agrees
				// with the chosen communicator type while Pipe is unchanged.
				if (!string.IsNullOrWhiteSpace(_options.Pipe))
					return _options.Pipe;
				return "FILEBASED";
			}
		}
		#endregion Properties

		#region Public Methods
		/// <summary>
		/// The reply is parsed as a string and discarded; only a failure from the communicator
		/// reaches the caller.
		/// </summary>
		public async Task AddMainObject(string sessionId, ObjectType type, object obj, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetAddMainObjectRequest(_clientId, token, sessionId, type, obj, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		public async Task AddObject(string sessionId, object obj, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetAddObjectRequest(_clientId, token, sessionId, obj, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		/// <summary>
		/// Unlike the session-scoped calls, this takes a context rather than a session id and
		/// returns the reply as a string.
		/// </summary>
		public async Task<string> CreateSession(IContext context, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetCreateSessionRequest(_clientId, token, context, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		public async Task DestroySession(string sessionId, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetDestroySessionRequest(_clientId, token, sessionId, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		/// <summary>
		/// T is the field value type inside FieldResult; the communicator parses the reply straight
		/// into FieldResult&lt;T&gt;.
		/// </summary>
		public async Task<FieldResult<T>> EvaluateField<T>(IContext context, FieldDefinition fieldRef, bool includeFormatting, object parameters, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetEvaluateFieldRequest(_clientId, token, context, fieldRef, includeFormatting, parameters, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<FieldResult<T>>(request);
		}

		/// <summary>
		/// All field definitions travel in one request, and the reply is read as a single array of
		/// results.
		/// </summary>
		public async Task<FieldResult<T>[]> EvaluateFields<T>(IContext context, FieldDefinition[] fieldRefs, bool includeFormatting, object parameters, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetEvaluateFieldsRequest(_clientId, token, context, fieldRefs, includeFormatting, parameters, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<FieldResult<T>[]>(request);
		}

		/// <summary>
		/// isoDateFormat defaults to false here, while EvaluatePath requires it. Null values of the
		/// nullable flags are handed to the factory unchanged.
		/// </summary>
		public async Task<ObjectResult<T>> EvaluateObjectById<T>(IContext context, string objectId, bool? includeCals, bool? includeDefaults, bool? isoDateFormat = false, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetEvaluateObjectByIdRequest(_clientId, token, context, objectId, includeCals, includeDefaults, isoDateFormat, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<ObjectResult<T>>(request);
		}

		public async Task<ObjectByTableIdFileOrderResult<T>> EvaluateObjectByTableIdFileOrder<T>(IContext context, string tableId, int fileOrder, bool? includeCals, bool? includeDefaults, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetEvaluateObjectByTableIdFileOrderRequest(_clientId, token, context, tableId, fileOrder, includeCals, includeDefaults, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<ObjectByTableIdFileOrderResult<T>>(request);
		}

		public async Task<PathResult<T>> EvaluatePath<T>(IContext context, string path, string rootObjectId, bool? isoDateFormat, object parameters, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetEvaluatePathRequest(_clientId, token, context, path, rootObjectId, isoDateFormat, parameters, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<PathResult<T>>(request);
		}

		public async Task<PathResult<T>[]> EvaluatePaths<T>(IContext context, string[] paths, string rootObjectId, bool? isoDateFormat, object parameters, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetEvaluatePathsRequest(_clientId, token, context, paths, rootObjectId, isoDateFormat, parameters, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<PathResult<T>[]>(request);
		}

		/// <summary>
		/// The caller's T is the type the reply is parsed into; no conversion happens in this
		/// class.
		/// </summary>
		public async Task<T> GetCachedValue<T>(string sessionId, string key, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetCachedValueRequest(_clientId, token, sessionId, key, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<T>(request);
		}

		/// <summary>
		/// This builder takes the user agent and TOTP before the two flags, unlike the other
		/// builders, where they come last. Both flags default to false.
		/// </summary>
		public async Task<T> GetExecutionContextObject<T>(string sessionId, ObjectType objectType, string token = "", string totp = "", bool applyEventSource = false, bool enrichObjects = false)
		{
			var request = _calcRequestFactory.GetExecutionContextObjectRequest(_clientId, token, sessionId, objectType, _userAgent, totp, applyEventSource, enrichObjects);
			return await _calcServiceCommunicator.SendCalcRequest<T>(request);
		}

		public async Task<T> NewObject<T>(string sessionId, ObjectType objectType, object options, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetNewObjectRequest(_clientId, token, sessionId, objectType, options, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<T>(request);
		}

		public async Task RemoveObject(string sessionId, string objectId, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetRemoveObjectRequest(_clientId, token, sessionId, objectId, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		/// <summary>
		/// Uses the generic factory overload so the static type of value reaches the request
		/// builder; the reply is discarded.
		/// </summary>
		public async Task SetCachedValue<T>(string sessionId, string key, T value, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetSetCachedValueRequest<T>(_clientId, token, sessionId, key, value, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		public async Task SetDefaultFileId(string sessionId, string defaultFileId, string token = "", string totp = "")
		{
			// no longer supported, should be removed from interface in next breaking version
			throw new NotImplementedException();
		}

		/// <summary>
		/// fieldRef is an IFieldRef here, not the FieldDefinition that the evaluate calls take.
		/// </summary>
		public async Task SetValue<T>(string sessionId, IFieldRef fieldRef, T value, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetSetValueRequest<T>(_clientId, token, sessionId, fieldRef, value, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		public async Task UpdateObject<T>(string sessionId, T obj, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetUpdateObjectRequest<T>(_clientId, token, sessionId, obj, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		/// <summary>
		/// All objects go in one request rather than one UpdateObject round trip each.
		/// </summary>
		public async Task UpdateObjects<T>(string sessionId, T[] objects, string token = "", string totp = "")
		{
			var request = _calcRequestFactory.GetUpdateObjectsRequest<T>(_clientId, token, sessionId, objects, _userAgent, totp);
			await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		public async Task<T> UpdateExecutionContext<T>(string sessionId, object obj, string token = "", string totp = "")
		{
			throw new Exception("not supported");
		}

		/// <summary>
		/// From this method on, token has no default and must be passed, while totp still defaults
		/// to empty.
		/// </summary>
		public async Task<DocumentCalculationResult<T>> EvaluateDocumentCalculations<T>(IContext context, string fnText, object[] parameters, string token, string totp = "")
		{
			var request = _calcRequestFactory.GetEvaluateDocumentCalculationsRequest(_clientId, token, context, fnText, parameters, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<DocumentCalculationResult<T>>(request);
		}

		/// <summary>
		/// Needs neither a session nor a context, only the matter id and the includeFields flag.
		/// </summary>
		public async Task<T> GetMatterTables<T>(string matterId, bool includeFields, string token, string totp = "")
		{
			var request = _calcRequestFactory.GetMatterTablesRequest(_clientId, token, matterId, includeFields, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<T>(request);
		}

		/// <summary>
		/// Both JS path calls take only field definitions, with no session or context.
		/// </summary>
		public async Task<T> GetJsPath<T>(FieldDefinition fieldRef, string token, string totp = "")
		{
			var request = _calcRequestFactory.GetJsPathRequest(_clientId, token, fieldRef, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<T>(request);
		}

		public async Task<T[]> GetJsPaths<T>(FieldDefinition[] fieldRefs, string token, string totp = "")
		{
			var request = _calcRequestFactory.GetJsPathsRequest(_clientId, token, fieldRefs, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<T[]>(request);
		}

		/// <summary>
		/// encodedCalculations is passed to the factory exactly as given; no encoding happens here.
		/// </summary>
		public async Task<string> InitDocumentCalculations(string sessionId, string documentId, string encodedCalculations, string token, string totp = "")
		{
			var request = _calcRequestFactory.GetInitCalculationsRequest(_clientId, token, sessionId, documentId, encodedCalculations, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		/// <summary>
		/// Returns the reply string instead of discarding it, as InitDocumentCalculations and
		/// RemoveDocumentCalculation also do.
		/// </summary>
		public async Task<string> SetDocumentCalculation(string sessionId, string documentId, string fnText, string fnName, string token, string totp = "")
		{
			var request = _calcRequestFactory.GetSetCalculationRequest(_clientId, token, sessionId, documentId, fnText, fnName, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		public async Task<string> RemoveDocumentCalculation(string sessionId, string documentId, string fnName, string token, string totp = "")
		{
			var request = _calcRequestFactory.GetRemoveCalculationRequest(_clientId, token, sessionId, documentId, fnName, _userAgent, totp);
			return await _calcServiceCommunicator.SendCalcRequest<string>(request);
		}

		public Task<string> GetMergeFieldJsPath(DocMergeFieldReference fieldRef, string token, string totp = "")
		{
			throw new NotImplementedException();
		}

		public Task<List<string>> GetMergeFieldJsPaths(DocMergeFieldReference[] fieldRefs, string token, string totp = "")
		{
			throw new NotImplementedException();
		}

		public Task<TableField> GetMergeFieldTableField(DocMergeReference fieldRef, string token, string totp = "")
		{
			throw new NotImplementedException();
		}

		public Task<TableField[]> GetMergeFieldTableFields(DocMergeReference[] fieldRefs, string token, string totp = "")
		{
			throw new NotImplementedException();
		}
		#endregion Public Methods
	}
}
