/*
 * Declares access to a Word document's CustomXMLParts. Parts are fetched by namespace URI or by
 * role: word, document fields, signatures or LEAP events. Other members refresh the fields part
 * from matter JSON, copy parts between documents, replace table references through an IDataStore,
 * and manage signature and event entries.
 */
using ElriZa.Content.SelriTixter;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace ElriZa.Content.Interop
{
    public interface ICustomXmlPartService
    {
        /// <summary>
        /// The general lookup; the role-specific getters below take no namespace argument.
        /// </summary>
        CustomXMLPart GetDocumentCustomPart(Document wordDocument, string nameSpaceUri);

        /// <summary>
        /// Here matterJson is a raw string, while GetTokenFromMatterJson takes a parsed JObject and
        /// a jsPath.
        /// </summary>
        void UpdateDocumentFieldsCustomPart(Document wordDocument, string matterJson, ISelriTixter fieldFormatter,
            bool excludeApiTables);

        void AddNewFieldFlagToWordCustomPart(CustomXMLPart customPart, string value);

        void CopyCustomXmlParts(Document fromDocument, Document toDocument);

        void CopyDocumentXml(Document toDocument, string documentFieldsXML);

        CustomXMLPart GetWordCustomPart(Document wordDocument);

        CustomXMLPart GetDocumentFieldsCustomPart(Document wordDocument);

        JToken GetTokenFromMatterJson(JObject matterJson, string jsPath);

        CustomXMLPart GetSignaturesCustomPart(Document wordDocument);

        CustomXMLPart GetLeapEventsCustomPart(Document wordDocument);

        /// <summary>
        /// This method and the next take an IDataStore instead of a Word Document.
        /// </summary>
        IList<string> GetFieldsToReplace(IDataStore dataStore, string oldTableId, string oldFileOrder);

        void ReplaceReferences(IDataStore dataStore, string oldTableId, string oldFileOrder, string newTableId,
            string newFileOrder, Dictionary<string, string> dictJSPaths, string newTableDocName);

        /// <summary>
        /// Takes the CustomXMLPart itself instead of a Document.
        /// </summary>
        void CleanUpDeletedField(string id, CustomXMLPart customPart);

        void CleanupUnusedAlbeRelsCustomXml(Document wordDocument, List<string> exceptions);

        void DeleteSignatureFieldCustomXml(Document wordDocument, string Id);

        void CleanUpMergeFieldSignatureCustomXml(Document wordDocument, List<string> mergeFields);

        IEnumerable<LeapSignature> GetSignaturesFromCustomXml(Document wordDocument);

        /// <summary>
        /// Returns a bool, unlike the other signature members, which return void or an IEnumerable.
        /// </summary>
        bool UpdatePendingSignatureField(Document wordDocument, string mergeFieldName);

        void AddSignatureCustomXml(Document wordDocument, LeapSignature signature);

        void AddLeapEventToCustomXmlPart(Document wordDocument, string leapEvent, string id);

        /// <summary>
        /// These last members act on the whole document and take no id.
        /// </summary>
        void DeleteAllCustomXmlPart(Document wordDocument);

        void ConvertAllContentControlsToText(Document wordDocument);

        void ConvertLEAPContentControlsToText(Document wordDocument);

        void DeleteLeapEventsChildren(Document wordDocument);
    }
}
