/*
 * Checks content control field bundles against their data sources and writes the outcome back onto
 * each bundle as IsValid, plus Value for template data and matter fields. ValidateMappings groups
 * bundles by their MappingType string and sends each group to its own check. Bundles with no type
 * are guessed: GUID mappings are tried as calculations, then questions, and the rest as matter
 * fields; a match fills in MappingType. Question and calculation checks look up ids in the
 * document's data store, template data is evaluated as XPath over a custom XML part, and matter
 * fields go through an asynchronous calculation service. GetChangedFields reads the resulting
 * flags to build prefixed paths.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.FixFieldBindings;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    /// <summary>
    /// Keeps no per-call state, so all results live on the bundle objects passed in.
    /// </summary>
    public class FieldMappingValidator
    {

        /// <summary>
        /// Used only to note matter fields whose mapping is empty.
        /// </summary>
        private readonly ILogger _logger;

        public FieldMappingValidator()
        {
            _logger = LoggerFactory.Create<FieldMappingValidator>();
        }

        public async Task ValidateMappings(ITalveRexumentInfo documentInfo, IList<ContentControlFieldBundle> fieldsToBeProcessed)
        {
            // A bundle whose MappingType is set but matches none of the four names lands in no
            // group, and its IsValid is left as it was.
            var matterFields = fieldsToBeProcessed.Where(a => a.MappingType == MappingType.MatterField.ToString()).ToList();
            var questionFields = fieldsToBeProcessed.Where(a => a.MappingType == MappingType.Question.ToString()).ToList();
            var calculationFields = fieldsToBeProcessed.Where(a => a.MappingType == MappingType.Calculation.ToString()).ToList();
            var templateDataFields = fieldsToBeProcessed.Where(a => a.MappingType == MappingType.TemplateData.ToString()).ToList();
            var unknownMappingTypeFields = fieldsToBeProcessed.Where(a => string.IsNullOrEmpty(a.MappingType)).ToList();

            if (matterFields.Count > 0)
            {
                await ValidateMatterFields(documentInfo, matterFields);
            }

            if (questionFields.Count > 0)
            {
                ValidateQuestionFields(documentInfo, questionFields);
            }

            if (calculationFields.Count > 0)
            {
                ValidateCalculationFields(documentInfo, calculationFields);
            }

            if (templateDataFields.Count > 0)
            {
                ValidateTemplateDataFields(documentInfo, templateDataFields);
            }

            // Untyped bundles are handled last, after the typed groups.
            if (unknownMappingTypeFields.Count > 0)
            {
                await ValidateUnknownMappingTypes(documentInfo, unknownMappingTypeFields);
            }
        }

        public List<string> GetChangedFields(IList<ContentControlFieldBundle> fields)
        {
            // Bundles typed during validation of untyped fields are included too, since their
            // MappingType was filled in. A valid question mapped to abc yields LEAPask/abc.
            var questions = fields.Where(a => a.IsValid && a.MappingType == MappingType.Question.ToString()).Select(a => "LEAPask/" + a.Mapping);
            var calculations = fields.Where(a => a.IsValid && a.MappingType == MappingType.Calculation.ToString()).Select(a => "LEAPFunction/" + a.Mapping);

            // Question paths come before calculation paths in the list.
            return questions.Concat(calculations).ToList();
        }

        private void ValidateTemplateDataFields(ITalveRexumentInfo documentInfo, IList<ContentControlFieldBundle> fields)
        {
            var dataStore = new WordDocumentDataStore(documentInfo.WordDocument);

            // If this part is absent, every template data field is marked invalid.
            var templateDataPart = dataStore.GetCustomXmlPart(XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace) as Microsoft.Office.Core.CustomXMLPart;
            if (templateDataPart != null)
            {

                // The part's XML is read once and reused for every field's XPath.
                string xmlString = templateDataPart.XML;
                ElriZa.Content.Evaluator.TemplateDataEvaluator _templateEvaluator = new ElriZa.Content.Evaluator.TemplateDataEvaluator();
                foreach (var field in fields)
                {
                    ElriZa.Content.Evaluator.TemplateDataEvaluationResult templateResult = _templateEvaluator.EvaluateXpathWithValidation(xmlString, field.Mapping);
                    // Any status other than ok marks the field invalid and leaves its Value
                    // unchanged.
                    if (templateResult.Status == "ok")
                    {
                        field.IsValid = true;
                        field.Value = templateResult.Value;
                    }
                    else
                    {
                        field.IsValid = false;
                    }
                }
            }
            else
            {
                foreach (var field in fields)
                {
                    field.IsValid = false;
                }
            }
        }

        private async Task ValidateUnknownMappingTypes(ITalveRexumentInfo documentInfo, IList<ContentControlFieldBundle> fields)
        {
            // Null, empty and non-GUID mappings all go to the matter field path, because
            // Guid.TryParse returns false for them.
            var calcFields = fields.Where(a => IsGuid(a.Mapping)).ToList();
            var matterFields = fields.Where(a => !IsGuid(a.Mapping)).ToList();
            if (calcFields.Count > 0)
            {
                ValidateCalculationFields(documentInfo, calcFields);

                // Only ids not found among calculations are retried as questions, so an id found
                // as a calculation keeps the Calculation type.
                var questionableCalcFields = calcFields.Where(a => !a.IsValid).ToList();
                if (questionableCalcFields.Count > 0)
                {
                    ValidateQuestionFields(documentInfo, questionableCalcFields);
                }
            }

            if (matterFields.Count > 0)
            {
                await ValidateMatterFields(documentInfo, matterFields);
            }
        }

        private bool IsGuid(string mapping)
        {
            return Guid.TryParse(mapping, out _);
        }

        private void ValidateQuestionFields(ITalveRexumentInfo documentInfo,  IList<ContentControlFieldBundle> fields)
        {
            //LeapAsks
            ValidateQuestionOrCalculationFields(documentInfo, XmlConverterFactory.LeapAsksConfig, fields, MappingType.Question);
        }
           
        private void ValidateCalculationFields(ITalveRexumentInfo documentInfo, IList<ContentControlFieldBundle> fields)
        {
            //LeapFunctions
            ValidateQuestionOrCalculationFields(documentInfo, XmlConverterFactory.LeapFunctionsConfig, fields, MappingType.Calculation);
        }

        private void ValidateQuestionOrCalculationFields(ITalveRexumentInfo documentInfo, XmlConfig xmlConfig,  IList<ContentControlFieldBundle> fields, MappingType mappingType)
        {
            var dataStore = new WordDocumentDataStore(documentInfo.WordDocument);
            foreach (var field in fields)
            {
                // This is only an existence check; Value is not set for questions or calculations.
                if (dataStore.GetById(xmlConfig, field.Mapping) != null)
                {
                    field.IsValid = true;
                    // An explicit MappingType is never overwritten, only an empty one is filled.
                    if (string.IsNullOrEmpty(field.MappingType))
                    {
                        field.MappingType = mappingType.ToString();
                    }
                }
                else
                {
                    field.IsValid = false;
                }
            }
        }

        private async Task ValidateMatterFields(ITalveRexumentInfo documentInfo, IList<ContentControlFieldBundle> matterFields)
        {
            //MatterFields
            var communicationServiceType = documentInfo.UseRenraRiaServices ? CommunicationServiceType.DesignService : CommunicationServiceType.Local;
            var calcService = ServiceLocator.Resolve<LocalCalcServiceFactory>().Resolve(communicationServiceType);

            //Check for empty path
            var paths = matterFields.Where(f => !string.IsNullOrEmpty(f.Mapping)).Select(a => a.Mapping);
            // Bundles with an empty mapping are left out of the request, so they get no result and
            // their IsValid is not changed here.
            if (paths.Count() != matterFields.Count())
            {
                _logger.Debug("Some paths have not been fixed.");
            }

            var context = documentInfo.GetSessionContext();
            var contextData = new Newtonsoft.Json.Linq.JObject();
            // The context data is an empty JSON object. paths is a deferred query that is
            // enumerated again by ToArray.
            var results = await calcService.EvaluatePaths(documentInfo.Token, paths.ToArray(), context, contextData, null);

            foreach (var result in results)
            {
                if (result.Status == "ok")
                {
                    // Several bundles may share one path, and each receives the same result. A
                    // returned path that matches no bundle is ignored.
                    var fields = matterFields.Where(a => a.Mapping == result.Path);
                    foreach (var field in fields)
                    {
                        field.IsValid = true;
                        // The raw result is turned into a string and then passed through
                        // CleanUpValue before it is stored.
                        field.Value = CustomXmlPartService.CleanUpValue(result.Result.ToString());
                        if (string.IsNullOrEmpty(field.MappingType))
                        {
                            field.MappingType = MappingType.MatterField.ToString();
                        }
                    }
                }
                else
                {
                    // Bundles whose path is missing from the results are left unchanged, not
                    // marked invalid.
                    var fields = matterFields.Where(a => a.Mapping == result.Path);
                    foreach (var field in fields)
                    {
                        field.IsValid = false;
                    }
                }
            }
        }
    }
}
