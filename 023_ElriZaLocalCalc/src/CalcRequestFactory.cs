/*
 * Builds CalcRequest objects that describe calls to a calc service. Each one holds a method, a
 * relative URL with any query string, a header set and, for most calls, a typed body; nothing is
 * sent here. Every public method starts from GenerateHeaders, so each request gets its own bearer
 * header and a fresh request id. Evaluation and session-creation calls carry the caller's
 * IContext, while the per-session calls wrap a bare session id in a new SessionContext. The class
 * keeps no fields, so calls are independent and may come in any order; a communicator such as the
 * file-based one later serializes the result and delivers it.
 */
using ElriZa.LocalCalc.Contracts;
using ElriZa.LocalCalc.Model;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Utilities.Extensions;

namespace ElriZa.LocalCalc
{
    public class CalcRequestFactory : ICalcRequestFactory
    {

        /// <summary>
        /// Returns a new GUID string on every call, so each request gets its own id. The file-based
        /// communicator uses this id as the name of both the request file and the reply file it
        /// waits for.
        /// </summary>
        private string GenerateRequestId()
        {
            return Guid.NewGuid().ToString();
        }

        /// <summary>
        /// Every public builder goes through here, so a change to the header scheme reaches all
        /// requests at once. The token is prefixed with "Bearer " exactly as given, and a new
        /// request id is drawn each time.
        /// </summary>
        private CalcRequestHeaders GenerateHeaders(string token, string clientId, string userAgent, string leapDataType)
        {
            var calcRequestHeaders = new CalcRequestHeaders
            {
                Authorization = "Bearer " + token,
                ClientId = clientId,
                RequestId = GenerateRequestId(),
                UserAgent = userAgent
            };

            // A null, empty or whitespace leapDataType leaves LeapDataType unassigned; for
            // example, "" or "  " adds nothing, while "x" is copied unchanged.
            if (!string.IsNullOrWhiteSpace(leapDataType))
            {
                calcRequestHeaders.LeapDataType = leapDataType;
            }

            return calcRequestHeaders;
        }

        #region Session Management


        /// <summary>
        /// Sends the caller's context as the only body field. The session calls below take a
        /// session id instead of a context.
        /// </summary>
        public CalcRequest GetCreateSessionRequest(string clientId, string token, IContext context, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/create",
                Body = new CreateSessionCalcRequestBody
                {
                    ExecutionContext = context
                }
            };
        }

        /// <summary>
        /// Uses DELETE with no body, so the session id travels only in the query string, appended
        /// as given.
        /// </summary>
        public CalcRequest GetDestroySessionRequest(string clientId, string token, string sessionId, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "DELETE",
                Url = "/api/session/destroy" + "?sessionId=" + sessionId,
            };
        }

        #endregion

        #region Evaluation

        /// <summary>
        /// IncludeDefaults is fixed to false here and in the plural variant. The untyped parameters
        /// object goes straight into the body for the serializer.
        /// </summary>
        public CalcRequest GetEvaluateFieldRequest(string clientId, string token, IContext context, FieldDefinition fieldRef, bool includeFormatting, object parameters, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/evaluate/field",
                Body = new EvaluateFieldCalcRequestBody
                {
                    ExecutionContext = context,
                    FieldRequest = fieldRef,
                    IncludeFormatting = includeFormatting,
                    Params = parameters,
                    IncludeDefaults = false
                }
            };
        }

        /// <summary>
        /// Has the same body shape as the single-field call, but with an array of field
        /// definitions. The array is attached by reference, so changes made to it before
        /// serialization show up in the request.
        /// </summary>
        public CalcRequest GetEvaluateFieldsRequest(string clientId, string token, IContext context, FieldDefinition[] fieldRefs, bool includeFormatting, object parameters, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/evaluate/fields",
                Body = new EvaluateFieldsCalcRequestBody
                {
                    ExecutionContext = context,
                    FieldRequests = fieldRefs,
                    IncludeFormatting = includeFormatting,
                    Params = parameters,
                    IncludeDefaults = false
                }
            };
        }

        /// <summary>
        /// Null flags get different defaults: a null includeCalcs becomes false, while a null
        /// includeDefaults or isoDateFormat becomes true. For example, (null, null, false) yields
        /// IncludeCalcs false, IncludeDefaults true and IsoDateFormat false.
        /// </summary>
        public CalcRequest GetEvaluateObjectByIdRequest(string clientId, string token, IContext context,
            string objectId, bool? includeCalcs, bool? includeDefaults, bool? isoDateFormat, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/evaluate/objectbyid",
                Body = new EvaluateObjectByIdCalcRequestBody
                {
                    ExecutionContext = context,
                    ObjectId = objectId,
                    IncludeCalcs = includeCalcs.GetValueOrDefault(),
                    IncludeDefaults = includeDefaults.GetValueOrDefault(true),
                    IsoDateFormat = isoDateFormat.GetValueOrDefault(true)
                }
            };
        }

        /// <summary>
        /// Uses the same defaulting as the object-by-id call, minus the date-format flag: a null
        /// includeCalcs becomes false and a null includeDefaults becomes true. fileOrder is passed
        /// through unchecked.
        /// </summary>
        public CalcRequest GetEvaluateObjectByTableIdFileOrderRequest(string clientId, string token, IContext context,
            string tableId, int fileOrder, bool? includeCalcs, bool? includeDefaults, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/evaluate/objectbytableidfileorder",
                Body = new EvaluateObjectByTableIdFileOrderCalcRequestBody
                {
                    ExecutionContext = context,
                    TableId = tableId,
                    FileOrder = fileOrder,
                    IncludeCalcs = includeCalcs.GetValueOrDefault(),
                    IncludeDefaults = includeDefaults.GetValueOrDefault(true)
                }
            };
        }

        /// <summary>
        /// Unlike the object calls, isoDateFormat stays nullable here, so null reaches the body as
        /// null rather than as a default. A null rootObjectId becomes an empty string;
        /// SupportTempObject is always true and IncludeDefaults always false.
        /// </summary>
        public CalcRequest GetEvaluatePathRequest(string clientId, string token, IContext context, string path, string rootObjectId, bool? isoDateFormat,
            object parameters, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/evaluate/path",
                Body = new EvaluatePathCalcRequestBody
                {
                    ExecutionContext = context,
                    Path = path,
                    IsoDateFormat = isoDateFormat,
                    ObjectId = rootObjectId ?? string.Empty,
                    IncludeDefaults = false,
                    SupportTempObject = true,
                    Params = parameters
                }
            };
        }


        /// <summary>
        /// Multi-path form of the path call, with identical defaults; the paths array is sent as
        /// given.
        /// </summary>
        public CalcRequest GetEvaluatePathsRequest(string clientId, string token, IContext context, string[] paths, string rootObjectId, bool? isoDateFormat,
            object parameters, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/evaluate/paths",
                Body = new EvaluatePathsCalcRequestBody
                {
                    ExecutionContext = context,
                    Paths = paths,
                    IsoDateFormat = isoDateFormat,
                    ObjectId = rootObjectId ?? string.Empty,
                    IncludeDefaults = false,
                    SupportTempObject = true,
                    Params = parameters
                }
            };
        }


        #endregion

        #region CTO

        /// <summary>
        /// The setup body carries only the four configuration strings and, unlike the evaluation
        /// calls, no execution context.
        /// </summary>
        public CalcRequest GetSetupRequest(string clientId, string token, string region, string env, string brand, string classPath, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/setup",
                Body = new SetupCalcRequestBody
                {
                    Region = region,
                    Env = env,
                    Brand = brand,
                    ClassPath = classPath
                }
            };
        }

        /// <summary>
        /// Reads a cached session value with GET, so sessionId and key are appended to the query
        /// string as given and there is no body.
        /// </summary>
        public CalcRequest GetCachedValueRequest(string clientId, string token, string sessionId, string key, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "GET",
                Url = "/api/session/cache/value" + "?sessionId=" + sessionId + "&key=" + key,
            };
        }

        /// <summary>
        /// Both optional flags default to false. Utils.GetObjecType turns the ObjectType enum into
        /// the value placed in the body, and the context holds only the session id.
        /// </summary>
        public CalcRequest GetExecutionContextObjectRequest(string clientId, string token, string sessionId, ObjectType objectType, string userAgent, string leapDataType, bool applyEventSource = false, bool enrichObjects = false)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/getexecutioncontextobject",
                Body = new GetExecutionContextObjectCalcRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    ObjectType = Utils.GetObjecType(objectType),
                    ApplyEventSource = applyEventSource,
                    EnrichObjects = enrichObjects
                }
            };
        }

        /// <summary>
        /// The untyped options object is passed into the body unchanged. The object type is
        /// converted the same way as in the execution-context call.
        /// </summary>
        public CalcRequest GetNewObjectRequest(string clientId, string token, string sessionId, ObjectType objectType, object options, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/newobject",
                Body = new NewObjectCalcRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    ObjectType = Utils.GetObjecType(objectType),
                    Options = options
                }
            };
        }

        /// <summary>
        /// Names the object to remove by its id alone, within the given session; no object type is
        /// sent.
        /// </summary>
        public CalcRequest GetRemoveObjectRequest(string clientId, string token, string sessionId, string objectId, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/removeobject",
                Body = new RemoveObjectCalcRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    ObjectId = objectId
                }
            };
        }

        /// <summary>
        /// Posts to the same path the GET read uses, but here the session, key and value travel in
        /// the body. T fixes the declared type of Value in that body.
        /// </summary>
        public CalcRequest GetSetCachedValueRequest<T>(string clientId, string token, string sessionId, string key, T value, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/cache/value" + "?",
                Body = new SetCachedValueCalcRequestBody<T>
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    Key = key,
                    Value = value
                }
            };
        }

        /// <summary>
        /// The field reference is held as the interface instance, so its concrete type decides what
        /// gets serialized; value is typed by T.
        /// </summary>
        public CalcRequest GetSetValueRequest<T>(string clientId, string token, string sessionId, IFieldRef fieldRef, T value, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/setvaluebyfieldref",
                Body = new SetValueByFieldRefCalcRequestBody<T>
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    FieldRef = fieldRef,
                    Value = value
                }
            };
        }

        /// <summary>
        /// Sends one object of type T in the Object field; the plural form below sends an array in
        /// Objects instead.
        /// </summary>
        public CalcRequest GetUpdateObjectRequest<T>(string clientId, string token, string sessionId, T obj, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/updateobject",
                Body = new UpdateObjectCalcRequestBody<T>
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    Object = obj
                }
            };
        }

        /// <summary>
        /// The objects array is attached as passed, so an empty array produces an empty Objects
        /// list.
        /// </summary>
        public CalcRequest GetUpdateObjectsRequest<T>(string clientId, string token, string sessionId, T[] objects, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/updateobjects",
                Body = new UpdateObjectsCalcRequestBody<T>
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    Objects = objects
                }
            };
        }

        /// <summary>
        /// Unlike the plain add call below, this one also sends the object type, converted through
        /// Utils.GetObjecType.
        /// </summary>
        public CalcRequest GetAddMainObjectRequest(string clientId, string token, string sessionId, ObjectType objectType, object obj, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/addmainobject",
                Body = new AddMainObjectCalcRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    ObjectType = Utils.GetObjecType(objectType),
                    Object = obj
                }
            };
        }

        /// <summary>
        /// Sends only the session id and the object itself, with no type field.
        /// </summary>
        public CalcRequest GetAddObjectRequest(string clientId, string token, string sessionId, object obj, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/addobject",
                Body = new AddObjectCalcRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId },
                    Object = obj
                }
            };
        }

        /// <summary>
        /// fnText is Base64 encoded, and the parameters are JSON-serialized and then Base64
        /// encoded. Params is set to null, so the arguments travel only as EncodedParams; for
        /// example, new object[] { 1, "a" } becomes the JSON [1,"a"] before encoding.
        /// </summary>
        public CalcRequest GetEvaluateDocumentCalculationsRequest(string clientId, string token, IContext context, string fnText, object[] parameters, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/evaluate/documentcalculation",
                Body = new EvaluateDocumentCalculationsCalcRequestBody
                {
                    ExecutionContext = context,
                    FnText = fnText.Base64Encode(),
                    Params = null,
                    EncodedParams = JsonConvert.SerializeObject(parameters).Base64Encode()
                }
            };
        }

        /// <summary>
        /// bool.ToString gives "True" or "False", so ToLower is needed to put "true" or "false" in
        /// the query; for example, includeFields true appends "&amp;includeFields=true".
        /// </summary>
        public CalcRequest GetMatterTablesRequest(string clientId, string token, string matterId, bool includeFields, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "GET",
                Url = "/api/schema/mattertables" + "?matterId=" + matterId + "&includeFields=" + includeFields.ToString().ToLower()
            };
        }

        /// <summary>
        /// Copies the four addressing properties of the field definition into a flat body. A null
        /// fieldRef throws NullReferenceException when its properties are read.
        /// </summary>
        public CalcRequest GetJsPathRequest(string clientId, string token, FieldDefinition fieldRef, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/schema/jspath",
                Body = new GetJsPathCalcRequestBody
                {
                    TableId = fieldRef.TableId,
                    FieldId = fieldRef.FieldId,
                    FileOrder = fieldRef.FileOrder,
                    Instance = fieldRef.Instance
                }
            };
        }

        /// <summary>
        /// The body is a plain array with one entry per field definition, in the same order. An
        /// empty array yields an empty body array, and a null array makes Select throw
        /// ArgumentNullException.
        /// </summary>
        public CalcRequest GetJsPathsRequest(string clientId, string token, FieldDefinition[] fieldRefs, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/schema/jspaths",
                Body = fieldRefs.Select(a => new GetJsPathCalcRequestBody
                {
                    TableId = a.TableId,
                    FieldId = a.FieldId,
                    FileOrder = a.FileOrder,
                    Instance = a.Instance
                }).ToArray()
            };
        }

        /// <summary>
        /// Here the session context also carries the document id. encodedCalculations is passed
        /// through as given; unlike the document-calculation call, this method does no encoding.
        /// </summary>
        public CalcRequest GetInitCalculationsRequest(string clientId, string token, string sessionId, string documentId, string encodedCalculations, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/document/initcalculations",
                Body = new InitCalculationsRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId, DocumentId = documentId },
                    EncodedCalculations = encodedCalculations
                }
            };
        }

        /// <summary>
        /// fnText is sent as plain text here, not Base64 encoded. The remove call below identifies
        /// its target by the same kind of fnName.
        /// </summary>
        public CalcRequest GetSetCalculationRequest(string clientId, string token, string sessionId, string documentId, string fnText, string fnName, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/document/setcalculation",
                Body = new SetCalculationRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId, DocumentId = documentId },
                    FnText = fnText,
                    FnName = fnName
                }
            };
        }

        /// <summary>
        /// Sends only the function name plus the session and document ids.
        /// </summary>
        public CalcRequest GetRemoveCalculationRequest(string clientId, string token, string sessionId, string documentId, string fnName, string userAgent, string leapDataType)
        {
            return new CalcRequest
            {
                Headers = GenerateHeaders(token, clientId, userAgent, leapDataType),
                Method = "POST",
                Url = "/api/session/document/removecalculation",
                Body = new RemoveCalculationRequestBody
                {
                    ExecutionContext = new SessionContext { SessionId = sessionId, DocumentId = documentId },
                    FnName = fnName
                }
            };
        }

        #endregion
    }
}
