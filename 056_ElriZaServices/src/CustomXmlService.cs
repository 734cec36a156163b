using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using DocumentFormat.OpenXml.Packaging;
using ElriZa.Content;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Core.DTOs;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Utilities.Extensions;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    /// <summary>
    /// Word custom XML work over the document's data store: the LEAP parts (fields, table fields,
    /// asks, functions, conditional fields, bookmark fields, template data) are refreshed through
    /// the document builder and saved back.
    /// </summary>
    public class CustomXmlService : ICustomXmlService
    {
        private readonly IDocumentBuilderService _documentBuilderService;
        private readonly ILogger _logger;

        private static readonly XmlConfig[] LeapParts =
        {
            XmlConverterFactory.AlbeRelsConfig, XmlConverterFactory.LeapTableFieldsConfig,
            XmlConverterFactory.LeapConditionalFieldsConfig, XmlConverterFactory.LeapAsksConfig,
            XmlConverterFactory.LeapFunctionsConfig, XmlConverterFactory.LeapSignatureConfig,
            XmlConverterFactory.LeapTemplateDataConfig, XmlConverterFactory.LeapBookmarkFieldsConfig
        };

        public CustomXmlService(IDocumentBuilderService documentBuilderService)
        {
            _logger = LoggerFactory.Create<CustomXmlService>();
            _documentBuilderService = documentBuilderService;
        }

        public void UpdateFields(ITalveRexumentInfo talveRexumentInfo, List<string> changedFields, bool updateAllCustomXmlParts = false)
        {
            var dataStore = new WordDocumentDataStore(talveRexumentInfo.WordDocument);
            var request = CreateRequest(talveRexumentInfo, dataStore, updateAllCustomXmlParts ? null : changedFields);
            var response = _documentBuilderService.UpdateCustomXmlPartsAsync(talveRexumentInfo.Token, request, talveRexumentInfo.UseRenraRiaServices).Result;
            SaveResponse(dataStore, response);
        }

        public async Task UpdateFieldsPartial(ITalveRexumentInfo talveRexumentInfo, List<string> changedFields)
        {
            var dataStore = new WordDocumentDataStore(talveRexumentInfo.WordDocument);
            var request = CreateRequest(talveRexumentInfo, dataStore, changedFields);
            var response = await _documentBuilderService.UpdateCustomXmlPartsAsync(talveRexumentInfo.Token, request, talveRexumentInfo.UseRenraRiaServices);
            SaveResponse(dataStore, response);
        }

        private static UpdateCustomXmlPartsRequest CreateRequest(ITalveRexumentInfo info, IDataStore dataStore, List<string> changedFields)
        {
            // A part the document does not hold goes as empty text, which the builder reads as a part with no entries.
            string Part(XmlConfig config) => dataStore.Get(config.XmlNameSpace)?.ToString(SaveOptions.DisableFormatting).Base64Encode() ?? string.Empty;
            return new UpdateCustomXmlPartsRequest
            {
                MatterId = info.MatterId,
                CardId = info.CardId,
                SessionId = info.SessionId,
                DocumentId = info.DocumentId,
                DocumentCreationDate = info.DocumentCreationDate,
                DefaultTableId = info.DefaultTableId,
                DefaultTableOrder = info.DefaultTableOrder,
                DefaultPersonInstance = info.DefaultPersonInstance,
                AlbeRelsXml = Part(XmlConverterFactory.AlbeRelsConfig),
                LeapTableFieldsXml = Part(XmlConverterFactory.LeapTableFieldsConfig),
                LeapAsksXml = Part(XmlConverterFactory.LeapAsksConfig),
                LeapFunctionsXml = Part(XmlConverterFactory.LeapFunctionsConfig),
                LeapConditionalFieldsXml = Part(XmlConverterFactory.LeapConditionalFieldsConfig),
                LeapTemplateDataXml = Part(XmlConverterFactory.LeapTemplateDataConfig),
                LeapBookmarkFieldsXml = Part(XmlConverterFactory.LeapBookmarkFieldsConfig),
                ChangedFields = changedFields
            };
        }

        private static void SaveResponse(IDataStore dataStore, UpdateCustomXmlPartsResponse response)
        {
            void Save(XmlConfig config, string xml) { if (!string.IsNullOrEmpty(xml)) dataStore.Save(config, xml.Base64Decode()); }
            Save(XmlConverterFactory.AlbeRelsConfig, response.AlbeRelsXml);
            Save(XmlConverterFactory.LeapTableFieldsConfig, response.LeapTableFieldsXml);
            Save(XmlConverterFactory.LeapAsksConfig, response.LeapAsksXml);
            Save(XmlConverterFactory.LeapFunctionsConfig, response.LeapFunctionsXml);
            Save(XmlConverterFactory.LeapConditionalFieldsConfig, response.LeapConditionalFieldsXml);
            Save(XmlConverterFactory.LeapBookmarkFieldsConfig, response.LeapBookmarkFieldsXml);
        }

        /// <summary>
        /// Writes the document's session and matter identity into its TalveRexumentData part, as
        /// the workbook version does; the token is kept only when setToken is true, and IsReady is
        /// cleared when asked.
        /// </summary>
        public TalveRexumentData UpdateTalveRexumentData(ITalveRexumentInfo talveRexumentInfo, IDataStore dataStore, bool setToken, bool resetIsReadyFlag = false)
        {
            var data = GetTalveRexumentData(dataStore) ?? new TalveRexumentData { DocumentCreationDate = talveRexumentInfo.DocumentCreationDate };
            data.SessionId = talveRexumentInfo.SessionId;
            data.Region = talveRexumentInfo.Region;
            data.FirmId = talveRexumentInfo.FirmId;
            data.Server = talveRexumentInfo.UserServer;
            data.MatterId = talveRexumentInfo.MatterId;
            data.IsPrecedent = talveRexumentInfo.IsPrecedent ? "1" : "0";
            data.Action = talveRexumentInfo.GetAction();
            data.MatterTypeId = talveRexumentInfo.MatterTypeId;
            data.State = talveRexumentInfo.State;
            data.DocumentId = talveRexumentInfo.DocumentId;
            data.PrecedentId = talveRexumentInfo.PrecedentId;
            data.DefaultTableId = talveRexumentInfo.DefaultTableId;
            data.DefaultTableOrder = talveRexumentInfo.DefaultTableOrder;
            data.DefaultPersonInstance = talveRexumentInfo.DefaultPersonInstance;
            if (!string.IsNullOrWhiteSpace(talveRexumentInfo.DocumentVersionId))
            {
                data.DocumentVersionId = talveRexumentInfo.DocumentVersionId;
            }
            data.ApiToken = setToken ? talveRexumentInfo.Token : string.Empty;
            if (resetIsReadyFlag)
            {
                data.IsReady = false;
            }
            SaveTalveRexumentData(data, dataStore);
            return data;
        }

        public List<T> GetFields<T>(ITalveRexumentInfo talveRexumentInfo, Func<T, bool> predicate)
        {
            return new EntityRepository<T, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<T>(), new WordDocumentDataStore(talveRexumentInfo.WordDocument))
                .List().Where(predicate).ToList();
        }

        public void EnsureDocumentHasTalveRexumentData(ITalveRexumentInfo talveRexumentInfo)
        {
            var dataStore = new WordDocumentDataStore(talveRexumentInfo.WordDocument);
            if (!HasTalveRexumentData(dataStore))
                UpdateTalveRexumentData(talveRexumentInfo, dataStore, false);
        }

        /// <summary>
        /// Removes LEAP parts that hold no entries any more.
        /// </summary>
        public void CleanupUnreferencedCustomXml(Document document)
        {
            var dataStore = new WordDocumentDataStore(document);
            foreach (var config in LeapParts.Where(c => c != XmlConverterFactory.LeapTemplateDataConfig))
            {
                if (dataStore.GetCustomXmlPart(config.XmlNameSpace) != null && !dataStore.HasElements(config.XmlNameSpace))
                    dataStore.DeleteCustomXmlPart(config.XmlNameSpace);
            }
        }

        public void CombineCustomXml(Document precedentDoc, Document containerDoc)
        {
            var precedentDataStore = new WordDocumentDataStore(precedentDoc);
            var containerDataStore = new WordDocumentDataStore(containerDoc);
            foreach (var config in LeapParts)
                CopyCustomXml(precedentDataStore, containerDataStore, config);
        }

        public void CopyCustomXml(WordDocumentDataStore precedentDataStore, WordDocumentDataStore containerDataStore, XmlConfig config)
        {
            var precedentXml = precedentDataStore.Get(config.XmlNameSpace);
            if (precedentXml != null)
                containerDataStore.CombineCustomXml(config, precedentXml);
        }

        public bool HasContentControls(Document document) => document.ContentControls.Count > 0;
        public bool HasContentControls(IDataStore dataStore) => dataStore.HasElements(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace) || dataStore.HasElements(XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace);
        public bool HasLeapAsks(IDataStore dataStore) => dataStore.HasElements(XmlConverterFactory.LeapAsksConfig.XmlNameSpace);
        public bool HasLeapAsks(WordprocessingDocument document) => HasLeapAsks(new WordProcessingDocumentDataStore(document));
        public bool HasLeapAsks(Document document) => HasLeapAsks(new WordDocumentDataStore(document));
        public bool HasTalveRexumentData(IDataStore dataStore) => dataStore.Get(XmlConverterFactory.TalveRexumentDataConfig.XmlNameSpace) != null;
        public bool HasSignatures(Document document) => new WordDocumentDataStore(document).HasElements(XmlConverterFactory.LeapSignatureConfig.XmlNameSpace);
        public bool HasSignatures(WordprocessingDocument document) => new WordProcessingDocumentDataStore(document).HasElements(XmlConverterFactory.LeapSignatureConfig.XmlNameSpace);
        public bool HasTableFields(Document document) => new WordDocumentDataStore(document).HasElements(XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace);
        public bool HasTemplate(IDataStore dataStore) => dataStore.HasElements(XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace);
        public bool HasBookmarkFields(Document document) => HasBookmarkFields(new WordDocumentDataStore(document));
        public bool HasBookmarkFields(IDataStore dataStore) => dataStore.HasElements(XmlConverterFactory.LeapBookmarkFieldsConfig.XmlNameSpace);

        public void RemoveTalveRexumentData(IDataStore dataStore) => dataStore.DeleteCustomXmlPart(XmlConverterFactory.TalveRexumentDataConfig.XmlNameSpace);

        public void SaveTalveRexumentData(TalveRexumentData docData, IDataStore dataStore)
        {
            new EntityRepository<TalveRexumentData, IDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), dataStore).Save(docData);
        }

        public TalveRexumentData GetTalveRexumentData(IDataStore dataStore)
        {
            return new EntityRepository<TalveRexumentData, IDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), dataStore).GetSingleEntity();
        }

        public void ClearTokenOnTalveRexumentData(Document document)
        {
            IDataStore dataStore = new WordDocumentDataStore(document);
            var data = GetTalveRexumentData(dataStore);
            if (data != null && !string.IsNullOrWhiteSpace(data.ApiToken))
            {
                data.ApiToken = string.Empty;
                SaveTalveRexumentData(data, dataStore);
            }
        }

        public void WordCustomPartWriteOneElement(Document document, string elementName, string elementValue)
        {
            var dataStore = new WordDocumentDataStore(document);
            var config = XmlConverterFactory.LeapWordCustomPartConfig;
            var part = dataStore.Get(config.XmlNameSpace) ?? new XElement(XName.Get("LEAPWordCustomPart", config.XmlNameSpace));
            part.SetElementValue(XName.Get(elementName.Replace(" ", string.Empty), config.XmlNameSpace), elementValue ?? string.Empty);
            dataStore.Save(config, part.ToString());
        }

        public string WordCustomPartReadElementValue(Document document, string elementName)
        {
            return new WordDocumentDataStore(document).ReadElementValue(XmlConverterFactory.LeapWordCustomPartConfig, elementName);
        }

        public Microsoft.Office.Core.CustomXMLPart GetCustomPartByNameSpaceUri(Document document, string nameSpaceUri)
        {
            return new WordDocumentDataStore(document).GetCustomXmlPart(nameSpaceUri) as Microsoft.Office.Core.CustomXMLPart;
        }

        public void UpdateDefaultTable(Document document, string defaultTable)
        {
            IDataStore dataStore = new WordDocumentDataStore(document);
            var data = GetTalveRexumentData(dataStore);
            if (data == null) return;
            data.DefaultTableId = defaultTable;
            SaveTalveRexumentData(data, dataStore);
        }

        public void UpdateRenmeNiaAddInData(Document document, string renmeNiaAddInData)
        {
            new WordDocumentDataStore(document).CreateOrUpdate(XmlConverterFactory.RenmeNiaAddInDataConfig, renmeNiaAddInData);
        }

        public string GetDocumentVersionId(IDataStore dataStore) => GetTalveRexumentData(dataStore)?.DocumentVersionId;

        /// <summary>
        /// Adds the (empty) prompt-runner part when the package has none.
        /// </summary>
        public void AddCortoPromptRunnerXMLPart(WordprocessingDocument document)
        {
            var dataStore = new WordProcessingDocumentDataStore(document);
            var config = XmlConverterFactory.SytaRenConfig;
            if (dataStore.Get(config.XmlNameSpace) == null)
                dataStore.Save(config, new XElement(XName.Get(config.RootElemenName, config.XmlNameSpace)).ToString());
        }

        [Obsolete("It stands now on DataStore level")]
        public bool GetIsCoauthoringDocument(IDataStore dataStore) => GetTalveRexumentData(dataStore)?.IsCoauthoringDocument ?? false;
    }
}
