/*
 * Defines the event envelope exchanged as JSON and the numeric type and action codes it carries.
 * EventType selects the processor in EventManager; Action is carried along for that processor to
 * read. Each enum also defines alias names that reuse existing values rather than adding new ones.
 */
using System;
using Newtonsoft.Json;

namespace ElriZa.LeapEventsService
{
    public class LeapEvent
    {
        /// <summary>
        /// The sender passes Id along with the encoded event, and the receiving handler finds the
        /// LeapEvent node through a matching id attribute.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("correlationId")]
        public string CorrelationId { get; set; }

        [JsonProperty("eventType")]
        public LeapEventType EventType { get; set; }

        [JsonProperty("action")]
        public LeapEventAction Action { get; set; }

        /// <summary>
        /// Data is typed object, so after deserialization it holds a Newtonsoft JSON token (a
        /// JObject for an object payload) rather than the sender's original type. Processors must
        /// read it as JSON.
        /// </summary>
        [JsonProperty("data")]
        public object Data { get; set; }
    }

    /// <summary>
    /// Each alias shares its value with an earlier member: DocumentSaved is 1 like VstoEvent, and
    /// Response is 4 like DocumentBuilderResponse. An alias and its original are therefore one
    /// dictionary key, and ToString on such a value may return either name, so compare values, not
    /// names.
    /// </summary>
    public enum LeapEventType
    {
        VstoEvent = 1,
        WordAppEvent = 2,
        DocumentBuilderRequest = 3,
        DocumentBuilderResponse = 4,
        CalcApiRequest = 5,
        CalcApiResponse = 6,
        WordAppEventResponse = 7,

        // Names the processors use
        DocumentSaved = VstoEvent, Response = DocumentBuilderResponse, WriteBack = CalcApiResponse, DocumentLoaded = WordAppEventResponse
    }

    /// <summary>
    /// Codes cluster by decade, and aliases share values too. For example, GetMode and
    /// WordApp_GetMode are both 22, and SP_Save and WordApp_SaveDocument are both 28.
    /// </summary>
    public enum LeapEventAction
    {
        // VSTO to app
        Vsto_SaveDocument = 10,
        Vsto_UpdateDocument = 11,

        // App to app
        WordApp_DeleteProcessedEvents = 21,
        WordApp_GetMode = 22,
        WordApp_GetToken = 23,
        WordApp_ResetTemplate = 24,
        WordApp_FindField = 25,
        WordApp_CreateDocument = 27,
        WordApp_SaveDocument = 28,

        // Document builder
        DocumentBuilder_UpdateFields = 31,
        DocumentBuilder_UpdateFieldsPartial = 32,
        DocumentBuilder_SetValue = 33,
        DocumentBuilder_NewDefinableTable = 34,
        DocumentBuilder_UpdateDefinableTable = 35,
        DocumentBuilder_UpdateDefinableTableBatch = 36,
        DocumentBuilder_DeleteDefinableTable = 37,

        /// <summary>
        /// Each builder response is its request plus ten. For example, DocumentBuilder_SetValue is
        /// 33 and DocumentBuilder_SetValueResponse is 43.
        /// </summary>
        DocumentBuilder_UpdateFieldsResponse = 41,
        DocumentBuilder_UpdateFieldsPartialResponse = 42,
        DocumentBuilder_SetValueResponse = 43,
        DocumentBuilder_NewDefinableTableResponse = 44,
        DocumentBuilder_UpdateDefinableTableResponse = 45,
        DocumentBuilder_UpdateDefinableTableBatchResponse = 46,
        DocumentBuilder_DeleteDefinableTableResponse = 47,

        // Calc
        Calc_EvaluatePaths = 51,
        /// <summary>
        /// Follows the same plus-ten rule: request 51 pairs with response 61.
        /// </summary>
        Calc_EvaluatePathsResponse = 61,

        // App to app response
        WordApp_GetModeResponse = 71,
        /// <summary>
        /// The app responses do not sit ten above their requests: WordApp_GetMode is 22, while
        /// WordApp_GetModeResponse is 71.
        /// </summary>
        WordApp_UpdateFields = 72,
        WordApp_GetTokenResponse = 73,
        WordApp_ResetTemplateResponse = 74,

        // Names the processors use
        GetMode = WordApp_GetMode, GetToken = WordApp_GetToken, TemplateDataReset = WordApp_ResetTemplate, File_Open = WordApp_FindField,
        CreateFromWord_Request = WordApp_CreateDocument, SP_Save = WordApp_SaveDocument, GetMode_Response = WordApp_GetModeResponse,
        GetToken_Response = WordApp_GetTokenResponse, TemplateDataResetCompleted = WordApp_ResetTemplateResponse,
        SaveCustomXmlFields = DocumentBuilder_UpdateFields, UpdateCustomXmlFieldsPartial = DocumentBuilder_UpdateFieldsPartial,
        ExecuteSetValue = DocumentBuilder_SetValue, ExecuteNewDefinableTable = DocumentBuilder_NewDefinableTable,
        ExecuteUpdateDefinableTable = DocumentBuilder_UpdateDefinableTable, ExecuteUpdateDefinableTableBatch = DocumentBuilder_UpdateDefinableTableBatch,
        ExecuteDeleteDefinableTable = DocumentBuilder_DeleteDefinableTable,
        /// <summary>
        /// UpdateCustomXmlFields is the response value 41, whereas SaveCustomXmlFields is the
        /// request value 31. Match on the number, not on how the alias reads.
        /// </summary>
        UpdateCustomXmlFields = DocumentBuilder_UpdateFieldsResponse, CustomXmlFieldsUpdated = DocumentBuilder_UpdateFieldsPartialResponse,
        ExecutedSetValue = DocumentBuilder_SetValueResponse, ExecutedNewDefinableTable = DocumentBuilder_NewDefinableTableResponse,
        ExecutedUpdateDefinableTable = DocumentBuilder_UpdateDefinableTableResponse, ExecutedUpdateDefinableTableBatch = DocumentBuilder_UpdateDefinableTableBatchResponse,
        ExecutedDeleteDefinableTable = DocumentBuilder_DeleteDefinableTableResponse,
        EvaluatePaths = Calc_EvaluatePaths, EvaluatePathsResponse = Calc_EvaluatePathsResponse,
    }
}
