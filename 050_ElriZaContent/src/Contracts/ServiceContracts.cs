using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Newtonsoft.Json.Linq;
using OpenXmlUpdate;
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Content
{
    /// <summary>The asks of a document, their groups, header and focus flag.</summary>
    public interface ILeapAskService
    {
        IList<LeapAsk> GetAsks();
        string GetHeader();
        bool GetFocusInDocument();
        List<LeapAskGroup> GetLeapAskGroups();
        void SaveHeader(string header);
        void SaveGroups(IList<LeapAskGroup> groups);
        void SaveFocusInDocument(bool focusInDocument);
        void Save(IList<LeapAsk> leapAsks, IList<LeapAskGroup> groups = null, string header = null, bool? focusInDocument = null);
        void AddOrUpdate(LeapAsk leapAsk, int position = -1);
        void Remove(string id);
        void UpdateOrders(Dictionary<string, int> leapAskGroupIndexes, IList<string> leapAskIds = null);
    }

    /// <summary>The conditional fields of a document.</summary>
    public interface ILeapConditionalFieldService
    {
        IList<LeapConditionalField> getConditionalFields();
        void Save(IList<LeapConditionalField> leapConditionals);
        void AddOrUpdate(LeapConditionalField leapConditional, int position = -1);
        void Remove(string id);
    }

    /// <summary>The bookmark fields of a document.</summary>
    public interface ILeapBookmarkFieldsService
    {
        IList<LeapBookmarkField> GetBookmarkFields();
        LeapBookmarkField GetBookmarkField(string id);
        void Save(IList<LeapBookmarkField> bookmarkField);
        void AddOrUpdate(LeapBookmarkField bookmarkField, int position = -1);
        void Remove(string id);
        void ValidateBookmarkName(string bookmarkName);
    }

    /// <summary>The functions (calculations) of a document.</summary>
    public interface ILeapFunctionService
    {
        IList<LeapFunction> getFunctions();
        LeapFunction getFunction(string id);
        void Save(IList<LeapFunction> leapFunction);
        void AddOrUpdate(LeapFunction leapFunction, int position = -1);
        void Remove(string id);
    }

    /// <summary>The field bindings (AlbeRels) of a document.</summary>
    public interface IAlbeRelService
    {
        IList<AlbeRel> getFields();
        void Save(IList<AlbeRel> fields);
        void AddOrUpdate(AlbeRel field);
        void Remove(string id);
    }

    /// <summary>Reads values and items out of template-data XML.</summary>
    public interface ITemplateDataService
    {
        Dictionary<string, string> GetValues(IList<string> paths, string templateDataXml);
        string GetValue(string path, string templateDataXml);
        List<TemplateData> GetTemplateDataList(string templateDataXml);
        List<XElement> GetItemElements(string data);
        List<XElement> GetItemElements(string path, string templateDataXml);
    }

    /// <summary>Builds OpenXml content controls and binds them to custom XML.</summary>
    public interface ITextFieldService
    {
        void AddBinding(SdtElement contentControl, string customXmlNameSpace, string xpath);
        SdtBlock CreateBlockContentControl(string title, string tag, string text, string styleId, bool IsPlainText = true);
        SdtBlock CreateBlockContentControl(string title, string tag, string text, bool IsPlainText = true);
        SdtRun CreateRunContentControl(string title, string tag, string text = "", bool IsPlainText = true);
    }

    /// <summary>Builds a LEAP table field (a table bound to a repeating section) in OpenXml.</summary>
    public interface ITableFieldService
    {
        TableRow CreateFooterRow(List<ColumnInfo> columns, EntityRepository<AlbeRel, WordProcessingDocumentDataStore> albeRelsCustomXml);
        Table CreateTableField(string leapTableFieldId, List<ColumnInfo> columns, string tableJsPath, string tableXpath, string styleId, int tableWidth);
    }

    /// <summary>Adds the LEAP styles to a .docx.</summary>
    public interface IWordStylesService
    {
        void AddLeapWordBillStyles(WordprocessingDocument document);
        void AddHyperlinkStyle(WordprocessingDocument document);
        bool IsStyleExists(WordprocessingDocument document, string styleId);
        void AddStyle(WordprocessingDocument document, string styleXml);
    }

    /// <summary>The task-pane web extensions of a .docx.</summary>
    public interface IWebExtensionPartService
    {
        void RemoveWordApp(WordprocessingDocument document, string appId);
        void RemoveWordApps(WordprocessingDocument document, List<string> excludedWordApps = null);
        void EnsureCustomXmlPartExists(WordprocessingDocument document, string customXmlPartNamespace, XElement emptyContent);
        void AddLEAPWordApp(WordprocessingDocument document, string wordAppReferenceId, string store = @"en-US", string storeType = @"OMEX");
        bool AddWebExtensionProperties(WordprocessingDocument document, string wordAppReferenceId, Dictionary<string, string> keyValues);
    }

    /// <summary>Document-level custom XML jobs on a .docx.</summary>
    public interface ICustomXmlPartOpenXmlService
    {
        JToken GetTokenFromMatterJson(JObject matterJson, string jsPath);
        XElement GetCustomPart(WordprocessingDocument oDocument, string namespaceUri);
        string ReadElementValue(WordprocessingDocument document, string elementName, string xmlNameSpace = null);
        bool IsUsingNewFields(WordprocessingDocument document);
        void UpdateDocumentFieldsCustomPart_OpenXml(WordprocessingDocument document, string matterJson, IOpenXmlUpdateService openXmlUpdateService, bool excludeApiTables);
        void RemoveDatasourceUsingOpenXml(string documentPath);
        bool HasLeapAsks(WordprocessingDocument document);
        string GetTemplateDataXml(WordprocessingDocument document);
        void AddCustomXml(WordprocessingDocument doc, string customXml, string xmlNamespace);
        List<string> GetFieldListFromOoxml(string ooxml);
        void AddWebExtensions(WordprocessingDocument document, string appReferenceId, string store = "developer", string storeType = "Registry");
    }
}

namespace OpenXmlUpdate
{
    /// <summary>Finds the JS paths a .docx is bound to and writes their values back into it.</summary>
    public interface IOpenXmlUpdateService
    {
        List<string> GetJSPathsFromDocument(WordprocessingDocument document, CustomXmlPartData customXmlPartData);
        void WriteJSValuesToDocument(WordprocessingDocument document, Dictionary<string, string> jsValues, CustomXmlPartData customXmlPartData, bool excludeApiTables);
    }
}

namespace ElriZa.Content.Evaluator
{
    using ElriZa.Content.Models;
    using ValbeLio.Api.Model;

    /// <summary>Evaluates asks, functions and fields in dependency order.</summary>
    public interface IEvaluationManager
    {
        void EvaluateValueSources(ContentValues values, IContext context, string token, string totp, bool isNew);
        void EvaluateAffectedValueSources(ContentValues values, IList<IValueSource> affctedValueSources, IContext context, string token, string totp);
        void EvaluateFields(ContentValues values, IList<IField> Fields);
        List<LeapAsk> EvaluateGroups(ContentValues values, IList<LeapAskGroup> groups);
    }

    /// <summary>Evaluates XPaths over template-data XML.</summary>
    public interface ITemplateDataEvaluator
    {
        TemplateDataEvaluationResult EvaluateXpathWithValidation(string templateDataXml, string xpath);
        string EvaluateXpath(string templateDataXml, string xpath);
        Dictionary<string, string> EvaluateXpaths(string templateDataXml, IList<string> xpaths);
    }
}
