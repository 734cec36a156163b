/*
 * Rebuilds the custom XML parts of a document by evaluating their values against matter data and
 * template data. Each public method follows the same path. It parses the incoming XML, which may
 * be base64, into a CustomXmlFieldsCollections. It fetches matter values for the JS paths those
 * fields need through the value service inside a session, and evaluates value sources, ask groups
 * and fields with a fresh EvaluationManager. It then serializes the mutated lists back to XML. A
 * session the method opened itself is destroyed in a finally block, while one supplied by the
 * request is left open. The full variants evaluate every field, the "WithChangedFields" variants
 * evaluate only what the changed fields affect, and the partial variants handle only asks and
 * functions.
 */
using ElriZa.Content.Enotes;
using ElriZa.Core;
using ElriZa.Core.DTOs;
using ElriZa.Core.Extensions;
using System;
using System.Collections.Generic;
using ElriZa.Content.Models;
using System.Linq;
using ElriZa.Content.Evaluator;
using ElriZa.Core.Models;
using ElriZa.Content.Repository;
using System.Threading.Tasks;
using ValbeLio.Api.Model;
using ElriZa.JS.Contracts.Models;
using ElriZa.Content.SelriTixter;
using ElriZa.Utilities.Extensions;
using ElriZa.Core.Services.Contracts;
using ElriZa.Content.Evaluator.Exceptions;
using Microsoft.Extensions.Logging;

namespace DocumentBuilder.Services
{
    /// <summary>
    /// Holds only the injected services. No request data is kept between calls: each public method
    /// maps its own DocumentBuilderContext from the request and passes it down explicitly.
    /// </summary>
    public class CustomXmlPartService : ICustomXmlPartService
    {
        private readonly IValueService _valueservice;
        private readonly ITemplateDataEvaluator _templateDataservice;
        private readonly ISelriTixter _fieldFormatter;
        private readonly ILogger<CustomXmlPartService> _logger;
        private readonly IDocumentCreationDateService _documentCreationDateService;
        private readonly IValueProvider _scriptRunner;
        private readonly ICustomXmlFieldsParser _customXmlFieldsParser;
        private readonly IChangeFieldsService _changeFieldsService;
        private readonly ElriZa.Core.Services.IMapperService _mapper;
        /// <summary>
        /// The currency symbol path is appended to every matter-value request. The evaluation code
        /// then reads it back by this key to construct EvaluationManager, and falls back to an
        /// empty symbol when the response does not contain it.
        /// </summary>
        private const string CURRENCY_SYMBOL_JSPATH = "firm.currency.symbol";

        /// <summary>
        /// Stores each dependency as given. No argument is checked here, so a null service only
        /// fails when the method that uses it runs.
        /// </summary>
        public CustomXmlPartService(IValueService valueService,
                                    ITemplateDataEvaluator templateDataService,
                                    IDocumentCreationDateService documentCreationDateService,
                                    ISelriTixter fieldFormatter,
                                    IValueProvider scriptRunner,
                                    ICustomXmlFieldsParser customXmlFieldsParser,
                                    IChangeFieldsService changeFieldsService,
                                    ElriZa.Core.Services.IMapperService mapper,
                                    ILogger<CustomXmlPartService> logger)
        {
            _valueservice = valueService;
            _templateDataservice = templateDataService;
            _documentCreationDateService = documentCreationDateService;
            _fieldFormatter = fieldFormatter;
            _scriptRunner = scriptRunner;
            _customXmlFieldsParser = customXmlFieldsParser;
            _changeFieldsService = changeFieldsService;
            _mapper = mapper;
            _logger = logger;
        }
        /// <summary>
        /// Matter-value lookup used by the full, dynamic and partial updates. It returns the whole
        /// response, so callers can also pass AvailablePaths back to the client. The path list
        /// comes from the parsed fields, each paired with a default file id.
        /// </summary>
        private async Task<EvaluatePathsMatterValuesResponse> GetMatterValues(IUserInfo userInfo,
                                                                 CustomXmlFieldsCollections customXmlFields,
                                                                    DocumentBuilderContext dc,
                                                                    bool addDocument,
                                                                    string templateDataXml)
        {
            // When a document is being added, it is registered with the value service before any
            // values are requested, in the same session. Nothing is registered when addDocument is
            // false or DocumentId is empty.
            if (addDocument && !string.IsNullOrEmpty(dc.DocumentId))
            {
                // The creation date is looked up only while it still holds its default value, so a
                // date already set on the context is reused rather than fetched again.
                if (dc.DocumentCreationDate == default)
                    dc.DocumentCreationDate = await _documentCreationDateService.GetDocumentCreationDate(dc.DocumentId, userInfo.AccessToken);

                await _valueservice.AddDocument(userInfo, dc.SessionId, dc.DocumentId, dc.DocumentCreationDate, dc.DocumentNumber);
            }

            var addedPaths = _customXmlFieldsParser.GetPathsWithDefaultFileId(customXmlFields);

            // The currency path is added with an empty default file id, alongside the field paths
            // returned by the parser.
            addedPaths.Add(new ElriZa.Core.Models.PathWithDefaultFileId(CURRENCY_SYMBOL_JSPATH, string.Empty));

            return await _valueservice.GetValuesResponse(userInfo, addedPaths, dc, templateDataXml);
        }

        /// <summary>
        /// Matter-value lookup used by the changed-fields updates. It requests paths only for
        /// sources not yet resolved, sources affected by the change, the affected ask groups and
        /// the extra affected JS paths. It returns just the MatterValues dictionary and may write a
        /// new SessionId into dc.
        /// </summary>
        private async Task<Dictionary<string, string>> GetMatterValues(IUserInfo userInfo,
                                                                       List<IValueSource> allValueSources,
                                                                       AffectedFieldsAndValueSources affectedItems,
                                                                       DocumentBuilderContext dc,
                                                                       string templateDataXml)
        {
            // Sources that are both unresolved and affected are listed once, according to the
            // sources' own equality. For example, unresolved {A, B} and affected {B, C} give {A,
            // B, C}.
            var paths = allValueSources.Where(a => !a.Resolved)
                                                  .Concat(affectedItems.ValueSources)
                                                  .Distinct()
                                                  .ToList();
            // Every value source in this list must implement IJsPathSource, because GetJsPaths
            // casts each one. Paths from the affected groups are appended after the source paths.
            var jsPaths = GetJsPaths(paths, affectedItems.Groups);
            jsPaths.AddRange(affectedItems.JsPaths);
            // The combined path list is not de-duplicated, so the same path can be sent more than
            // once.
            jsPaths.Add(CURRENCY_SYMBOL_JSPATH);
            //Do this check here if SessionId is empty
            if (string.IsNullOrEmpty(dc.SessionId))
            {
                // The session created here is written into dc. The caller's finally block
                // recognises it because request.SessionId is empty while dc.SessionId is not, and
                // destroys it.
                dc.SessionId = await _valueservice.CreateSession(userInfo, dc, false);
            }

            var matterValuesResponse = await _valueservice.GetValuesResponse(userInfo, jsPaths, dc, templateDataXml);
            return matterValuesResponse.MatterValues;
        }

        /// <summary>
        /// Updates only the LeapAsks and LeapFunctions parts for a set of changed fields. The steps
        /// run in order: parse, check dependencies, find the affected items, fetch values, evaluate
        /// the affected items, then serialize. The response also reports which value sources,
        /// fields and groups were affected.
        /// </summary>
        public async Task<UpdateCustomXmlPartsPartialResponse> UpdateCustomXmlPartsPartialWithChangedFieldsAsync(IUserInfo userInfo, UpdateCustomXmlPartsPartialRequest request, bool isBase64Encoded = true)
        {
            _logger.LogDebug("Updating Partial Custom Xml starting");

            try
            {
                var dc = _mapper.Map<DocumentBuilderContext>(request);

                CustomXmlFieldsCollections customXmlFields = _customXmlFieldsParser.ParsePartial(request.LeapAsksXml, request.LeapFunctionsXml, isBase64Encoded);
                var allValueSources = _customXmlFieldsParser.GetValueSources(customXmlFields);
                // ToDictionary throws if two value sources share an Id. Duplicate ids therefore
                // fail the request before any session is created.
                var allValueSourcesDictionary = allValueSources.ToDictionary(x => x.Id, x => x);
                // The dependency graph is checked before any remote call, so a cycle rejects the
                // request without touching the value service.
                CircularDependencyChecker.CheckForCircularDependency(allValueSourcesDictionary);
                // The partial parts hold no document fields, so this variant asks for affected
                // groups and value sources rather than affected fields.
                var affectedItems = _changeFieldsService.GetAffectedGroupsAndValueSources(customXmlFields, allValueSources, request.ChangedFields);
                 // In this partial variant, template data is only decoded. It gets no tab encoding
                 // or enote-table merge, unlike the full changed-fields update.
                 string templateDataXml = isBase64Encoded ? request.LeapTemplateDataXml.Base64Decode() : request.LeapTemplateDataXml;
                
                try
                {
                    // This call may create a session on dc when the request carried none. That is
                    // why the cleanup below compares request.SessionId with dc.SessionId.
                    var matterValues = await GetMatterValues(userInfo, allValueSources, affectedItems, dc, templateDataXml);
                    var templateDataValues = GetTemplateDataPaths(customXmlFields, templateDataXml);
                    var contentValues = new ContentValues
                    {
                        ValueSources = allValueSourcesDictionary,
                        MatterValues = matterValues,
                        TemplateDataValues = templateDataValues
                    };

                    // Evaluation writes results into the value source objects held by
                    // customXmlFields, which are the same objects serialized into the response
                    // below.
                    UpdateAffectedFields(contentValues, affectedItems, userInfo.AccessToken, userInfo.TOTP, dc);
                }
                finally
                {
                    // Only a session opened during this call is destroyed. A session supplied by
                    // the request stays open for the caller, and the cleanup runs even when
                    // evaluation throws.
                    if (string.IsNullOrEmpty(request.SessionId) && !string.IsNullOrEmpty(dc.SessionId))
                    {
                        await _valueservice.DestroySession(userInfo, dc.SessionId);
                    }
                }
                // Root attributes are adjusted only after evaluation has succeeded and the session
                // has been released.
                UpdateLeapAskAttributes(customXmlFields);

                _logger.LogDebug("Creating response containing LeapAsks and LeapFunctions custom xmls");
                var response = new UpdateCustomXmlPartsPartialResponse
                {
                    LeapAsksXml = SerializeToXml(customXmlFields.listLeapAsk, customXmlFields.LeapAsksRootAttributes, isBase64Encoded),
                    LeapFunctionsXml = SerializeToXml(customXmlFields.listLeapFunction, isBase64Encoded: isBase64Encoded),
                    ChangedFields = new ChangedLists(affectedItems.ValueSources, affectedItems.Fields, affectedItems.Groups)
                };

                _logger.LogDebug("Finished -  returning a UpdateCustomXmlPartsPartialResponse");

                return response;
            }
            catch (Exception ex)
            {
                // Every failure is logged and rethrown with its original stack. This includes the
                // BadRequestException raised by UpdateAffectedFields.
                _logger.LogError("Error while doing partial update of custom xml part. Error: {0}", ex);
                throw;
            }
        }
        /// <summary>
        /// Changed-fields update over all six custom XML parts. It follows the same flow as the
        /// partial variant, but computes affected fields as well as value sources and normalizes
        /// the template data before use.
        /// </summary>
        public async Task<UpdateCustomXmlPartsResponse> UpdateCustomXmlPartsWithChangedFieldsAsync(IUserInfo userInfo, UpdateCustomXmlPartsRequest request, bool isBase64Encoded = true)
        {
            _logger.LogDebug("Updating affected Custom XMLs starting");

            try
            {
                var dc = _mapper.Map<DocumentBuilderContext>(request);

                CustomXmlFieldsCollections customXmlFields = _customXmlFieldsParser.Parse(request, isBase64Encoded);
                var allValueSources = _customXmlFieldsParser.GetValueSources(customXmlFields);
                var allValueSourcesDictionary = allValueSources.ToDictionary(x => x.Id, x => x);
                CircularDependencyChecker.CheckForCircularDependency(allValueSourcesDictionary);
                // For a new document the asks are reset before the affected items are computed, so
                // that computation sees the reset state.
                if (request.IsNew)
                    customXmlFields.ResetAsks();
                var affectedItems = _changeFieldsService.GetAffectedFieldsAndValueSources(customXmlFields, allValueSources, request.ChangedFields);
                string templateDataXml = isBase64Encoded ? request.LeapTemplateDataXml.Base64Decode() : request.LeapTemplateDataXml;
                // Template data is tab-encoded and then has its enote tables merged. This is the
                // same preparation UpdateCustomXmlPartsAsync applies before XPaths are evaluated
                // against it.
                templateDataXml = templateDataXml.EncodeHtmlTabCharacters();
                templateDataXml = TemplateDataEnoteTableMerger.MergeEnoteTables(templateDataXml);

                try
                {
                    var matterValues = await GetMatterValues(userInfo, allValueSources, affectedItems, dc, templateDataXml);
                    var templateDataValues = GetTemplateDataPaths(customXmlFields, templateDataXml);
                    var contentValues = new ContentValues
                    {
                        ValueSources = allValueSourcesDictionary,
                        MatterValues = matterValues,
                        TemplateDataValues = templateDataValues
                    };

                    // Only the affected value sources, groups and fields are evaluated. Everything
                    // else keeps the values it arrived with in the request XML.
                    UpdateAffectedFields(contentValues, affectedItems, userInfo.AccessToken, userInfo.TOTP, dc);
                }
                finally
                {
                    if (string.IsNullOrEmpty(request.SessionId) && !string.IsNullOrEmpty(dc.SessionId))
                    {
                        await _valueservice.DestroySession(userInfo, dc.SessionId);
                    }
                }
                UpdateLeapAskAttributes(customXmlFields);

                _logger.LogDebug("Creating response containing custom xmls");
                var response = new UpdateCustomXmlPartsResponse
                {
                    AlbeRelsXml = SerializeToXml(customXmlFields.listAlbeRel, isBase64Encoded: isBase64Encoded),
                    LeapTableFieldsXml = SerializeToXml(customXmlFields.listLeapTableField, isBase64Encoded: isBase64Encoded),
                    LeapConditionalFieldsXml = SerializeToXml(customXmlFields.listLeapConditionalField, isBase64Encoded: isBase64Encoded),
                    LeapBookmarkFieldsXml = SerializeToXml(customXmlFields.listLeapBookmarkField, isBase64Encoded: isBase64Encoded),
                    LeapAsksXml = SerializeToXml(customXmlFields.listLeapAsk, customXmlFields.LeapAsksRootAttributes, isBase64Encoded),
                    LeapFunctionsXml = SerializeToXml(customXmlFields.listLeapFunction, isBase64Encoded: isBase64Encoded),
                    ChangedFields = new ChangedLists(affectedItems.ValueSources, affectedItems.Fields, affectedItems.Groups)
                };

                _logger.LogDebug("Finished - returning an UpdateCustomXmlPartsResponse");

                return response;
            }
            catch (Exception ex)
            {
                _logger.LogError("Error while updating custom xml part. Error: {0}", ex);
                throw;
            }
        }
        /// <summary>
        /// Flattens the JS paths of the given sources and then of the given ask groups, in that
        /// order, without removing duplicates. Empty inputs give an empty list.
        /// </summary>
        private List<string> GetJsPaths(List<IValueSource> affectedValueSources, List<LeapAskGroup> askGroups)
        {
            List<string> paths = new List<string>();
            foreach (IValueSource valueSource in affectedValueSources)
            {
                paths.AddRange(((IJsPathSource)valueSource).GetJsPaths());
            }
            foreach (LeapAskGroup askGroup in askGroups)
            {
                paths.AddRange(askGroup.GetJsPaths());
            }
            return paths;
        }

        /// <summary>
        /// Full update of all custom XML parts. It evaluates every value source, group and field,
        /// and reports the changes by comparing the result with an untouched copy of the input.
        /// </summary>
        public async Task<UpdateCustomXmlPartsResponse> UpdateCustomXmlPartsAsync(IUserInfo userInfo, UpdateCustomXmlPartsRequest request, bool isBase64Encoded = true)
        {
            _logger.LogDebug("Updating Custom XML starting");

            try
            {
                var dc = _mapper.Map<DocumentBuilderContext>(request);

                // The request is parsed twice. The first result is kept apart from ResetAsks and
                // evaluation, so ChangedLists can compare the before and after state.
                CustomXmlFieldsCollections originalCustomXmlFields = _customXmlFieldsParser.Parse(request, isBase64Encoded);
                CustomXmlFieldsCollections customXmlFields = _customXmlFieldsParser.Parse(request, isBase64Encoded);
                if (request.IsNew)
                    customXmlFields.ResetAsks();
                string templateDataXml = isBase64Encoded ? request.LeapTemplateDataXml.Base64Decode() : request.LeapTemplateDataXml;
                templateDataXml = templateDataXml.EncodeHtmlTabCharacters();
                templateDataXml = TemplateDataEnoteTableMerger.MergeEnoteTables(templateDataXml);
                bool useInternalSession = false;
                // A request with a card but no matter gets no session. Its session and default
                // table id and order are cleared, and useInternalSession stays false, so the
                // finally block destroys nothing.
                if (!string.IsNullOrEmpty(request.CardId) && string.IsNullOrEmpty(request.MatterId))
                {
                    dc.SessionId = string.Empty;
                    dc.DefaultTableId = string.Empty;
                    dc.DefaultTableOrder = string.Empty;
                }
                else
                {
                    // Otherwise a session is opened here only when the request did not supply one,
                    // and only that session is destroyed later.
                    useInternalSession = string.IsNullOrEmpty(request.SessionId);
                    if (useInternalSession)
                    {
                        // The flag is true when no document is being added. The fallback below
                        // always passes false.
                        bool waitingMessageOff = !request.AddDocument;
                        try
                        {
                            dc.SessionId = await _valueservice.CreateSession(userInfo, dc, waitingMessageOff);
                        }
                        catch (Exception ex)
                        {
                            _logger.LogDebug(ex, ex.Message);
                            dc.SessionId = await _valueservice.CreateSession(userInfo, dc, false);
                        }
                    }
                    else
                    {
                        dc.SessionId = request.SessionId;
                    }
                }

                EvaluatePathsMatterValuesResponse matterValuesResponse;
                try
                {
                    // Values are fetched and all fields evaluated inside the try, so the
                    // internally created session is released even when evaluation throws.
                    matterValuesResponse = await GetMatterValues(userInfo, customXmlFields, dc, request.AddDocument, templateDataXml);
                    UpdateFields(userInfo, customXmlFields, matterValuesResponse.MatterValues, templateDataXml, dc);
                }
                finally
                {
                    if (useInternalSession)
                    {
                        await _valueservice.DestroySession(userInfo, dc.SessionId);
                    }
                }

                // Applied after the session is released and before the asks are serialized with
                // their root attributes.
                UpdateLeapAskAttributes(customXmlFields);
                _logger.LogDebug("Creating response containing custom xmls");
                // AvailablePaths comes from the matter-value response. ChangedFields is derived by
                // comparing the snapshot parsed first with the evaluated collection.
                var response = new UpdateCustomXmlPartsResponse
                {
                    AlbeRelsXml = SerializeToXml(customXmlFields.listAlbeRel, isBase64Encoded: isBase64Encoded),
                    LeapTableFieldsXml = SerializeToXml(customXmlFields.listLeapTableField, isBase64Encoded: isBase64Encoded),
                    LeapConditionalFieldsXml = SerializeToXml(customXmlFields.listLeapConditionalField, isBase64Encoded: isBase64Encoded),
                    LeapBookmarkFieldsXml = SerializeToXml(customXmlFields.listLeapBookmarkField, isBase64Encoded: isBase64Encoded),
                    LeapAsksXml = SerializeToXml(customXmlFields.listLeapAsk, customXmlFields.LeapAsksRootAttributes, isBase64Encoded),
                    LeapFunctionsXml = SerializeToXml(customXmlFields.listLeapFunction, isBase64Encoded: isBase64Encoded),
                    AvailablePaths = matterValuesResponse.AvailablePaths,
                    ChangedFields = new ChangedLists(originalCustomXmlFields, customXmlFields)
                };

                _logger.LogDebug("Finished - returning an UpdateCustomXmlPartsResponse");

                return response;
            }
            catch (Exception ex)
            {
                _logger.LogError("Error while updating custom xml part. Error: {0}", ex);
                throw;
            }
        }
        /// <summary>
        /// Adds a "header" root attribute with the value "Questions" only when none exists, so a
        /// header from the request is kept. It then refreshes the group root attribute of the asks.
        /// </summary>
        private void UpdateLeapAskAttributes(CustomXmlFieldsCollections customXmlFields)
        {
            if (!customXmlFields.LeapAsksRootAttributes.ContainsKey("header"))
            {
                customXmlFields.LeapAsksRootAttributes.Add("header", "Questions");
            }
            customXmlFields.UpdateLeapAskGroupRootAttribute();
        }
        /// <summary>
        /// Full evaluation like UpdateCustomXmlPartsAsync, but with fewer steps. It has no
        /// card-only branch, no retry when opening a session, and no tab encoding or enote merge of
        /// the template data. The response omits the bookmark fields and ChangedFields.
        /// </summary>
        public async Task<UpdateCustomXmlPartsFieldsResponse> UpdateCustomXmlPartsDynamicAsync(IUserInfo userInfo, UpdateCustomXmlPartsRequest request, bool isBase64Encoded = true)
        {
            _logger.LogDebug("Updating Custom XML starting");

            try
            {
                var dc = _mapper.Map<DocumentBuilderContext>(request);

                CustomXmlFieldsCollections customXmlFields = _customXmlFieldsParser.Parse(request, isBase64Encoded);
                if (request.IsNew)
                    customXmlFields.ResetAsks();
                string templateDataXml = isBase64Encoded ? request.LeapTemplateDataXml.Base64Decode() : request.LeapTemplateDataXml;

                bool useInternalSession = string.IsNullOrEmpty(request.SessionId);
                if (useInternalSession)
                {
                    dc.SessionId = await _valueservice.CreateSession(userInfo, dc, false);
                }
                else
                {
                    dc.SessionId = request.SessionId;
                }

                EvaluatePathsMatterValuesResponse matterValuesResponse;
                try
                {
                    matterValuesResponse = await GetMatterValues(userInfo, customXmlFields, dc, request.AddDocument, templateDataXml);
                    UpdateFields(userInfo, customXmlFields, matterValuesResponse.MatterValues, templateDataXml, dc);
                }
                finally
                {
                    if (useInternalSession)
                    {
                        await _valueservice.DestroySession(userInfo, dc.SessionId);
                    }
                }

                UpdateLeapAskAttributes(customXmlFields);
                _logger.LogDebug("Creating response containing custom xmls");
                var response = new UpdateCustomXmlPartsFieldsResponse
                {
                    AlbeRelsXml = SerializeToXml(customXmlFields.listAlbeRel, isBase64Encoded: isBase64Encoded),
                    LeapTableFieldsXml = SerializeToXml(customXmlFields.listLeapTableField, isBase64Encoded: isBase64Encoded),
                    LeapConditionalFieldsXml = SerializeToXml(customXmlFields.listLeapConditionalField, isBase64Encoded: isBase64Encoded),

                    LeapAsksXml = SerializeToXml(customXmlFields.listLeapAsk, customXmlFields.LeapAsksRootAttributes, isBase64Encoded),
                    LeapFunctionsXml = SerializeToXml(customXmlFields.listLeapFunction, isBase64Encoded: isBase64Encoded),
                    AvailablePaths = matterValuesResponse.AvailablePaths
                };
                _logger.LogDebug("Finished - returning an UpdateCustomXmlPartsResponse");

                return response;
            }
            catch (Exception ex)
            {
                _logger.LogError("Error while updating custom xml part. Error: {0}", ex);
                throw;
            }
        }
        /// <summary>
        /// Evaluates everything in a fixed order: all value sources, then ask groups, then the
        /// sources that depend on the groups just evaluated, and finally the fields. Four
        /// evaluation errors are turned into BadRequestException.
        /// </summary>
        private void UpdateFields(IUserInfo userInfo
            , CustomXmlFieldsCollections customXmlFields
            , Dictionary<string, string> matterValues
            , string templateDataXml
            , DocumentBuilderContext dc)
        {
            var templateDataValues = GetTemplateDataPaths(customXmlFields, templateDataXml);
            var valueSources = _customXmlFieldsParser.GetValueSources(customXmlFields);
            var fields = _customXmlFieldsParser.GetFieldList(customXmlFields);

            _logger.LogDebug("Evaluating");
            var currencySymbol = string.Empty;
            // With no currency entry in the matter values, the manager is created with an empty
            // symbol.
            if (matterValues.ContainsKey(CURRENCY_SYMBOL_JSPATH))
            {
                currencySymbol = matterValues[CURRENCY_SYMBOL_JSPATH];
            }
            // A new manager is built for each call, so the currency symbol and any evaluation
            // state belong to this request only.
            IEvaluationManager manager = new EvaluationManager(_fieldFormatter, _scriptRunner, currencySymbol);
            var valueSourcesDictionary = valueSources.ToDictionary(x => x.Id, x => x);
            // The check runs here, before evaluation, in the full and dynamic updates. Those
            // updates do not check dependencies earlier.
            CircularDependencyChecker.CheckForCircularDependency(valueSourcesDictionary);

            try
            {
                var contentValues = new ContentValues
                {
                    ValueSources = valueSourcesDictionary,
                    MatterValues = matterValues,
                    TemplateDataValues = templateDataValues
                };

                var context = _valueservice.CreateContextFromDocumentBuilderContext(userInfo, dc, false);
                manager.EvaluateValueSources(contentValues, context, userInfo.AccessToken, userInfo.TOTP, dc.IsNew);
                var evaluatedGroups = manager.EvaluateGroups(contentValues, customXmlFields.listLeapAskGroup);
                // The extra pass runs only when some group was evaluated. Sources that depend on
                // the groups are evaluated after them so they see the groups' new values.
                if (evaluatedGroups.Count > 0)
                {
                    // Group ids are turned into dependency keys. For example, a group with Id "G1"
                    // becomes "LEAPAsk/G1", and that key is used to find the sources referring to
                    // the group.
                    var ids = evaluatedGroups.Select(a => "LEAPAsk/" + a.Id).ToList();
                    // Except removes the groups just evaluated from the dependants, so they are
                    // not evaluated a second time.
                    var toEval = _changeFieldsService.GetAffectedValueSourcesOnly(valueSources, ids).Except(evaluatedGroups).ToList();
                    manager.EvaluateAffectedValueSources(contentValues, toEval, context, userInfo.AccessToken, userInfo.TOTP);
                }

                manager.EvaluateFields(contentValues, fields);
            }
            catch (CircularDependencyException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (FunctionExecutionException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (MappingNotFoundException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (DependencyNotFoundException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
        }
        /// <summary>
        /// Changed-fields evaluation. It evaluates the affected sources, then the affected groups,
        /// then the sources depending on those groups, then the affected fields. The context is
        /// built directly from dc rather than through the value service.
        /// </summary>
        private void UpdateAffectedFields(ContentValues contentValues, AffectedFieldsAndValueSources affectedItems, string token, string totp, DocumentBuilderContext dc)
        {
            _logger.LogDebug("Evaluating");

            var currencySymbol = string.Empty;
            if (contentValues.MatterValues.ContainsKey(CURRENCY_SYMBOL_JSPATH))
            {
                currencySymbol = contentValues.MatterValues[CURRENCY_SYMBOL_JSPATH];
            }
            IEvaluationManager manager = new EvaluationManager(_fieldFormatter, _scriptRunner, currencySymbol);

            try
            {
                // The default file id is derived from the table id and order carried on the
                // context. Both are empty for card-only requests.
                var defaultFileId = _valueservice.GetDefaultFileId(dc.DefaultTableId, dc.DefaultTableOrder);
                var context = new SessionContext { SessionId = dc.SessionId, DefaultFileId = defaultFileId, DocumentId = dc.DocumentId };
                manager.EvaluateAffectedValueSources(contentValues, affectedItems.ValueSources, context, token, totp);
                var evaluatedGroups = manager.EvaluateGroups(contentValues, affectedItems.Groups);
                if (evaluatedGroups.Count > 0)
                {
                    var ids = evaluatedGroups.Select(a => "LEAPAsk/" + a.Id).ToList();

                    // Dependants are searched for across all parsed value sources, not only the
                    // affected ones.
                    var valueSources = contentValues.ValueSources.Values.ToList();
                    var toEval = _changeFieldsService.GetAffectedValueSourcesOnly(valueSources, ids).Except(evaluatedGroups).ToList();
                    manager.EvaluateAffectedValueSources(contentValues, toEval, context, token, totp);
                }
                manager.EvaluateFields(contentValues, affectedItems.Fields);
            }
            catch (CircularDependencyException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (FunctionExecutionException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (MappingNotFoundException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (DependencyNotFoundException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
        }
        /// <summary>
        /// Collects the template paths of all six field lists and resolves them against the
        /// template data in a single EvaluateXpaths call. It returns the dictionary that call
        /// produces.
        /// </summary>
        private Dictionary<string, string> GetTemplateDataPaths(CustomXmlFieldsCollections customXmlFields, string templateDataXml)
        {
            //For each template piece in all the xml parts (fields, asks,functions), 
            //go and get them evaluated from templateDataXml.
            _logger.LogDebug("Getting TemplateData paths");

            var paths = new List<string>();

            paths.AddRange(GetTemplatePaths(customXmlFields.listAlbeRel));
            paths.AddRange(GetTemplatePaths(customXmlFields.listLeapTableField));
            paths.AddRange(GetTemplatePaths(customXmlFields.listLeapAsk));
            paths.AddRange(GetTemplatePaths(customXmlFields.listLeapFunction));
            paths.AddRange(GetTemplatePaths(customXmlFields.listLeapConditionalField));
            paths.AddRange(GetTemplatePaths(customXmlFields.listLeapBookmarkField));

            return _templateDataservice.EvaluateXpaths(templateDataXml, paths);
        }
        /// <summary>
        /// Evaluation for the asks and functions parts only. It runs sources, groups, and then the
        /// sources depending on the evaluated groups, but evaluates no fields. Here toEval is not
        /// filtered against the evaluated groups.
        /// </summary>
        private void UpdateFieldsPartial(CustomXmlFieldsCollections customXmlFields, Dictionary<string, string> matterValues, string templateDataXml,
            string sessionId, string token, string totp, string defaultTableId, string defaultTableOrder, string documentId)
        {
            var templateDataValues = GetTemplateDataPaths(customXmlFields, templateDataXml);
            var valueSources = _customXmlFieldsParser.GetValueSources(customXmlFields);
            var currencySymbol = string.Empty;
            if (matterValues.ContainsKey(CURRENCY_SYMBOL_JSPATH))
            {
                currencySymbol = matterValues[CURRENCY_SYMBOL_JSPATH];
            }

            _logger.LogDebug("Evaluating");
            IEvaluationManager manager = new EvaluationManager(_fieldFormatter, _scriptRunner, currencySymbol);
            var valueSourcesDictionary = valueSources.ToDictionary(x => x.Id, x => x);
            CircularDependencyChecker.CheckForCircularDependency(valueSourcesDictionary);

            try
            {
                var contentValues = new ContentValues
                {
                    ValueSources = valueSourcesDictionary,
                    MatterValues = matterValues,
                    TemplateDataValues = templateDataValues
                };

                // The context is built from the separate arguments passed by
                // UpdateCustomXmlPartsPartialAsync rather than from a DocumentBuilderContext.
                var defaultFileId = _valueservice.GetDefaultFileId(defaultTableId, defaultTableOrder);
                var context = new SessionContext { SessionId = sessionId, DefaultFileId = defaultFileId, DocumentId = documentId };
                // isNew false: sources that already hold values are not forced to re-evaluate.
                manager.EvaluateValueSources(contentValues, context, token, totp, isNew: false);
                var evaluatedGroups = manager.EvaluateGroups(contentValues, customXmlFields.listLeapAskGroup);
                if (evaluatedGroups.Count > 0)
                {
                    var ids = evaluatedGroups.Select(a => "LEAPAsk/" + a.Id).ToList();

                    var toEval = _changeFieldsService.GetAffectedValueSourcesOnly(valueSources, ids);
                    manager.EvaluateAffectedValueSources(contentValues, toEval, context, token, totp);
                }
            }
            catch (CircularDependencyException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (FunctionExecutionException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (MappingNotFoundException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
            catch (DependencyNotFoundException ex)
            {
                throw new BadRequestException(message: ex.Message);
            }
        }
        /// <summary>
        /// Full evaluation of just the LeapAsks and LeapFunctions parts. It takes the same session
        /// handling as the dynamic update and returns the serialized parts with AvailablePaths.
        /// </summary>
        public async Task<UpdateCustomXmlPartsPartialResponse> UpdateCustomXmlPartsPartialAsync(IUserInfo userInfo, UpdateCustomXmlPartsPartialRequest request, bool isBase64Encoded = true)
        {
            _logger.LogDebug("Updating Partial Custom Xml starting");

            try
            {
                var dc = _mapper.Map<DocumentBuilderContext>(request);
                CustomXmlFieldsCollections customXmlFields = _customXmlFieldsParser.ParsePartial(request.LeapAsksXml, request.LeapFunctionsXml, isBase64Encoded);
                _customXmlFieldsParser.GetPathsWithDefaultFileId(customXmlFields);

                bool useInternalSession = string.IsNullOrEmpty(request.SessionId);
                if (useInternalSession)
                {
                    dc.SessionId = await _valueservice.CreateSession(userInfo, dc, false);
                }
                else
                {
                    dc.SessionId = request.SessionId;
                }

                // Template data is decoded only, without tab encoding or enote merge.
                string templateDataXml = isBase64Encoded ? request.LeapTemplateDataXml.Base64Decode() : request.LeapTemplateDataXml;

                EvaluatePathsMatterValuesResponse matterValuesResponse;
                try
                {
                    matterValuesResponse = await GetMatterValues(userInfo, customXmlFields, dc, request.AddDocument, templateDataXml);

                    // The default table id and order and the document id come straight from the
                    // request, while the session id comes from dc, which may hold the internally
                    // created one.
                    UpdateFieldsPartial(customXmlFields, matterValuesResponse.MatterValues, templateDataXml, dc.SessionId, userInfo.AccessToken, userInfo.TOTP, request.DefaultTableId, request.DefaultTableOrder, request.DocumentId);
                }
                finally
                {
                    if (useInternalSession)
                    {
                        await _valueservice.DestroySession(userInfo, dc.SessionId);
                    }
                }

                _logger.LogDebug("Creating response containing LeapAsks and LeapFunctions custom xmls");
                var response = new UpdateCustomXmlPartsPartialResponse
                {
                    LeapAsksXml = SerializeToXml(customXmlFields.listLeapAsk, customXmlFields.LeapAsksRootAttributes, isBase64Encoded),
                    LeapFunctionsXml = SerializeToXml(customXmlFields.listLeapFunction, isBase64Encoded: isBase64Encoded),
                    AvailablePaths = matterValuesResponse.AvailablePaths
                };
                _logger.LogDebug("Finished -  returning a UpdateCustomXmlPartsPartialResponse");

                return response;
            }
            catch (Exception ex)
            {
                _logger.LogError("Error while doing partial update of custom xml part. Error: {0}", ex);
                throw;
            }
        }

        /// <summary>
        /// Concatenates the template paths of each item in list order, keeping duplicates. An empty
        /// list gives an empty result.
        /// </summary>
        public IList<string> GetTemplatePaths<T>(IList<T> list) where T : ITemplateDataSource
        {
            _logger.LogDebug("Getting Template Paths from list of type " + typeof(T).Name);
            var paths = new List<string>();
            foreach (T item in list)
            {
                var itemPaths = item.GetPaths();
                paths.AddRange(itemPaths);
            }
            _logger.LogDebug("Finished");
            return paths;
        }

        /// <summary>
        /// The XML converter is chosen by the element type T. Root attributes are passed only for
        /// the asks, and every other list uses null. The output is base64-encoded when the input
        /// was decoded from base64, so callers get back the same encoding they sent.
        /// </summary>
        private string SerializeToXml<T>(IList<T> list, IDictionary<string, string> rootAttributes = null, bool isBase64Encoded = true)
        {
            _logger.LogDebug("Serializing list of type " + typeof(T).Name + " to xml");
            var createXmlString = XmlConverterFactory.GetXmlConverter<T>().ToXml(list, rootAttributes);
            if (isBase64Encoded)
            {
                return createXmlString.Base64Encode();
            }
            return createXmlString;
        }
    }
}
