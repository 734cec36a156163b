/*
 * Declares a Word service that adds content controls in several forms: checkbox, table-fill,
 * general, unbound and hyperlink. It also binds controls by xpath and namespace and reads or
 * writes AlbeRel and LeapTableField custom XML entries. Most add methods return the new
 * ContentControl. Several take a CustomXMLPart directly instead of looking one up.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;

namespace ElriZa.Content.Interop
{
    public interface IContentControlService
    {
        /// <summary>
        /// The range argument defaults to null, so callers may omit it.
        /// </summary>
        ContentControl AddCheckboxContentControl(Document wordDocument, CustomXMLPart customPart, string id, string jsPath, string tableId, string fieldId, string fileOrder, string docTableName, string docFieldName, Range range = null);

        /// <summary>
        /// Unlike the checkbox method, range is required here and the caller picks the
        /// WdContentControlType.
        /// </summary>
        ContentControl AddContentControlTableFill(Document wordDocument, CustomXMLPart customPart, WdContentControlType controlType, string id, string jsPath,
            string tableId, string fieldId, Range range, string xmlMapping, string title, string fieldName, string fieldType, MappingType mappingType);

        /// <summary>
        /// A method with the same name on ICustomXmlPartService takes an IDataStore instead of a
        /// Document. It also puts the new table doc name last.
        /// </summary>
        void ReplaceReferences(Document wordDocument, string oldTableId, string oldFileOrder, string newTableId,
            string newDocTableName, string newFileOrder, Dictionary<string, string> dictJSPaths);

        bool IsContentControlInTableField(ContentControl c);

        string GetFieldName(ContentControl c);

        /// <summary>
        /// Every argument after title is optional: range is null, both flags are false and index is
        /// an empty string.
        /// </summary>
        ContentControl AddContentControl(Document wordDocument, AlbeRel field, string fileOrder, string title, Range range = null,
            bool isCheckbox = false, bool isRichText = false, string index = "");

        /// <summary>
        /// Takes no Document, only strings and a LeapValueOps that defaults to None.
        /// </summary>
        string GetContentControlTitle(string docTableName, string docFieldName, string fileOrder, string jsPath,
            LeapValueOps op = LeapValueOps.None);

        void AddAlbeRelCustomXml(Document wordDocument, AlbeRel albeRel);

        ContentControl AddUnboundContentControl(Document wordDocument, string title, string placeholderText, string tag);

        ContentControl AddHyperlinkContentControl(Document wordDocument, AlbeRel field, string fileOrder, string title, string urlFieldId);

        /// <summary>
        /// The hyperlink table-fill variant takes displayText and displayTextXpath as well as
        /// xmlMapping and urlFieldName.
        /// </summary>
        ContentControl AddHyperlinkContentControlTableFill(Document wordDocument, CustomXMLPart customPart, string id, string jsPath,
            string tableId, Range range, string xmlMapping, string title, string urlFieldName, string displayText, string displayTextXpath);

        void BindContentControl(Document wordDocument, ContentControl oContentControl, string xpath, string xmlNamespace);

        /// <summary>
        /// Takes an existing ContentControl in place of the document, range and control type that
        /// AddContentControlTableFill takes. Otherwise its arguments largely match.
        /// </summary>
        void SetTableFieldContentControlProperties(ContentControl contentControl, CustomXMLPart customPart, string id, string mapping,
            string tableId, string fieldId, string xmlMapping, string title, string fieldName, string fieldType, MappingType mappingType);

        /// <summary>
        /// Returns the same model type that AddAlbeRelCustomXml accepts.
        /// </summary>
        AlbeRel GetAlbeRel(Document wordDocument, string id);

        /// <summary>
        /// Returns the same model type that AddLeapTableFieldCustomXml accepts.
        /// </summary>
        LeapTableField GetTableField(Document wordDocument, string id);

        void AddLeapTableFieldCustomXml(Document wordDocument, LeapTableField tableField);
    }
}
