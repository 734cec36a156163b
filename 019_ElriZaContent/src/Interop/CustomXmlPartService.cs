/*
 * Manages the custom XML parts that hold this application's data inside a Word document. It finds
 * or creates each part by namespace, copies field records between documents, fills field values
 * from matter JSON, and prunes signature and field records. GetDocumentCustomPart is the hub: most
 * methods go through it, and when a document has no non-built-in part for one of the five known
 * namespaces it adds a part with an empty root element. Signature and field-relation records are
 * reached in two ways: through EntityRepository over a WordDocumentDataStore, or by walking
 * CustomXMLNode children directly and reading attributes such as Mapping, TableId and FileOrder.
 * The class keeps no fields beyond constants, so all state lives in the document's parts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Office.Interop.Word;
using Microsoft.Office.Core;
using System.Xml;
using System.Xml.Linq;
using ElriZa.Content.SelriTixter;
using System.Xml.Serialization;
using Newtonsoft.Json.Linq;
using ElriZa.Content.Utils;
using Newtonsoft.Json;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;

namespace ElriZa.Content.Interop
{
    /// <summary>
    /// Each method works only on the document, part, data store or JSON passed to it, so no call
    /// depends on an earlier one.
    /// </summary>
    public class CustomXmlPartService : ICustomXmlPartService
    {
        #region Constants

        /// <summary>
        /// Element and attribute names of a field record. FILE_ORDER_NODE names the attribute
        /// ReplaceReferences adds to older nodes, and FIELD_NAME_NODE and ID_NODE are the child
        /// element names read from signature records.
        /// </summary>
        private const string MAPPING_NODE = "Mapping";
        private const string MAPPINGTYPE_NODE = "MappingType";
        private const string ID_NODE = "Id";
        private const string TYPE_NODE = "Type";
        private const string TABLE_ID_NODE = "TableId";
        private const string FIELD_ID_NODE = "FieldId";
        private const string FILE_ORDER_NODE = "FileOrder";
        private const string FIELD_NAME_NODE = "FieldName";
        public const string RAW_VALUE_NODE = "RawValue";
        public const string VALUE_NODE = "Value";
        private const string FORMAT_NODE = "Format";

        // this used so far for new fields custom flag
        private const string LEAP_WORD_CUSTOMXMLPART = "http://LEAPWordCustomPart.com";
        /// <summary>
        /// XPath to the first root element of the part. The ns0 prefix is the one Word maps to the
        /// part's own namespace in XPath queries.
        /// </summary>
        private const string LEAPWORDCUSTOMPART_ROOT_XPATH = "/ns0:LEAPWordCustomPart[1]";

        // to save document fields data
        private const string LEAPWORDTABLEFIELDS_ROOT_XPATH = "/ns0:LEAPWordTableFields[1]";
        /// <summary>
        /// Root of the part under LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART; XmlDetails pairs this path
        /// with that namespace.
        /// </summary>
        private const string ALBERELS_ROOT_XPATH = "/ns0:AlbeRels[1]";

        // signature
        private const string SIGNATUREFIELDS_ROOT_XPATH = "/ns0:LEAPSignatures[1]";

        // flag
        private const string NEW_FIELDS_DOCUMENT = "LEAPIsUsingNewFields";

        // name space for document fields custom xml part
        public const string LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART = "http://TalveRexumentFields.com";

        // name space for word table fields custom xml part
        public const string LEAP_WORD_TABLE_FIELD_CUSTOMXMLPART = "http://LEAPWordTableFields.com";

        // name space for signatures custom xml part
        public const string LEAP_SIGNATURES_CUSTOMXMLPART = "http://LEAPSignatures.com";

        // tags used for building the document fields custom xml part
        public const string ALBEREL = "AlbeRel";

        /// <summary>
        /// Builds the element name used for one field relation record.
        /// </summary>
        public static string AlbeRelElementName(string id)
        {
            // The element name is the fixed prefix plus the id. An id of "42" gives
            // "AlbeRel-42".
            return ALBEREL + "-" + id;
        }

        public const string LEAPTABLEFIELD = "LEAPTableField";



        /// <summary>
        /// Same pattern as AlbeRelElementName with the table-field prefix: an id of "5" gives
        /// "LEAPTableField-5".
        /// </summary>
        public static string LeapTableElementName(string id)
        {
            return LEAPTABLEFIELD + "-" + id;
        }

        // for issue events
        private const string LEAP_EVENTS_CUSTOMXMLPART = "http://LeapEvents.com";
        /// <summary>
        /// Root path of the events part, under which AddLeapEventToCustomXmlPart appends its
        /// elements.
        /// </summary>
        private const string LEAP_EVENTS_CUSTOMXMLPART_ROOT_XPATH = "/ns0:LeapEvents[1]";

        /// <summary>
        /// Serialization shape of one event. XmlText puts Value in the element's text, so an
        /// instance serializes as a LeapEvent element with no child elements.
        /// </summary>
        [XmlType(TypeName = "LeapEvent")]
        public class LeapEvent
        {
            [XmlText]
            public string Value { get; set; }
        }

        #endregion

        /// <summary>
        /// Unanchored, so it matches anywhere in a mapping path: "Signature", any run of word
        /// characters, then "Placeholder". Both "x.SignatureClientPlaceholder" and
        /// "SignaturePlaceholder" match, because the group may repeat zero times.
        /// </summary>
        private const string JSPATH_SIGNATURE_SUFFIX_REGEX = @"Signature(\w)*Placeholder";

        /// <summary>
        /// Appends one LeapEvent element holding the given text under the events root, and creates
        /// the events part first if the document has none. Any failure is written to the console
        /// and the call returns normally.
        /// </summary>
        public void AddLeapEventToCustomXmlPart(
            Microsoft.Office.Interop.Word.Document wordDocument,
            string leapEvent,
            string id)
        {
            CustomXMLNode oCustomNode = null;
            try
            {
                CustomXMLPart docCustomPart = GetDocumentCustomPart(
                    wordDocument,
                    LEAP_EVENTS_CUSTOMXMLPART);

                // For the events namespace GetDocumentCustomPart creates a missing part, so this
                // return only covers a null from the add itself.
                if (docCustomPart == null) return;

                oCustomNode = docCustomPart.SelectSingleNode(LEAP_EVENTS_CUSTOMXMLPART_ROOT_XPATH);

                // A null next-sibling argument makes AddNode append at the end of the root, so
                // events keep the order they were added in.
                docCustomPart.AddNode(
                    oCustomNode,
                    "LeapEvent",
                    LEAP_EVENTS_CUSTOMXMLPART,
                    null,
                    MsoCustomXMLNodeType.msoCustomXMLNodeElement,
                    leapEvent);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }
        }

        private void DeleteAllChildNodes(CustomXMLNode node)
        {
            foreach (CustomXMLNode child in node.ChildNodes)
                child.Delete();
        }

        /// <summary>
        /// cleanupUnusedAlbeRelsCustomXml
        /// </summary>
        /// <param name="wordDocument">Word document to cleanUp</param>
        public void CleanupUnusedAlbeRelsCustomXml(
            Microsoft.Office.Interop.Word.Document wordDocument, List<string> exceptions)
        {
            // The repository reads and writes AlbeRel records through the document's data store,
            // using the converter the factory supplies for AlbeRel.
            EntityRepository<AlbeRel, WordDocumentDataStore> albeRelRepository = new EntityRepository<AlbeRel, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), new WordDocumentDataStore(wordDocument));
            var albeRelService = new AlbeRelService(albeRelRepository);
            // Only fields flagged IsInConditionalField are candidates, and ids in exceptions are
            // kept. Except also drops duplicate ids, so each id is removed once. Example:
            // conditional fields "1" and "2" with exceptions {"2"} remove only "1". The exceptions
            // list must not be null, because Except throws on a null second sequence.
            var ids = albeRelService.getFields().Where(a => a.IsInConditionalField).Select(a => a.Id).ToList().Except(exceptions);

            foreach (var id in ids)
            {
                albeRelService.Remove(id);
            }
        }

        /// <summary>
        /// A signature stored under the placeholder id "NEW" is waiting for its merge field. If
        /// mergeFieldName ends with the stored FieldName, the record is re-keyed under a new GUID
        /// with the full merge field name, and the method returns true. Otherwise the pending
        /// record is dropped and it returns false. Example: pending FieldName "ClientSig" with
        /// mergeFieldName "Doc.ClientSig" is stored as "Doc.ClientSig" under a fresh id.
        /// </summary>
        public bool UpdatePendingSignatureField(
            Microsoft.Office.Interop.Word.Document wordDocument, string mergeFieldName)
        {
            EntityRepository<LeapSignature, WordDocumentDataStore> leapSignatureRepository = new EntityRepository<LeapSignature, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapSignature>(), new WordDocumentDataStore(wordDocument));
            var signature = leapSignatureRepository.Get("NEW");

            if (signature != null)
            {
                if (mergeFieldName.EndsWith(signature.FieldName))
                {
                    signature.FieldName = mergeFieldName;
                    signature.Id = Guid.NewGuid().ToString();  // translate to regular id
                    // The placeholder entry is removed before the re-keyed copy is written, so the
                    // "NEW" record does not stay beside it.
                    leapSignatureRepository.Remove("NEW");
                    leapSignatureRepository.AddOrUpdate(signature, signature.Id);
                    return true;
                }
                else
                {
                    // A mismatch still discards the pending record, so a later call cannot match
                    // it.
                    leapSignatureRepository.Remove("NEW");
                    return false;
                }
            }

            return false;
        }

        /// <summary>
        /// Keyed by signature.Id, so DeleteSignatureFieldCustomXml with the same id removes this
        /// record.
        /// </summary>
        public void AddSignatureCustomXml(Microsoft.Office.Interop.Word.Document wordDocument, LeapSignature signature)
        {
            EntityRepository<LeapSignature, WordDocumentDataStore> leapSignatureRepository = new EntityRepository<LeapSignature, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapSignature>(), new WordDocumentDataStore(wordDocument));
            leapSignatureRepository.AddOrUpdate(signature, signature.Id);
        }

        public void DeleteSignatureFieldCustomXml(
            Microsoft.Office.Interop.Word.Document wordDocument, string Id)
        {
            EntityRepository<LeapSignature, WordDocumentDataStore> leapSignatureRepository = new EntityRepository<LeapSignature, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapSignature>(), new WordDocumentDataStore(wordDocument));
            leapSignatureRepository.Remove(Id);
        }

        /// <summary>
        /// Reads the signatures part directly rather than through the repository. Office
        /// collections are 1-based, hence the loop from 1 to Count. Children whose XML is blank are
        /// skipped. Every other child is expected to have FieldName, JsPath and Id child elements,
        /// each of which is read as text.
        /// </summary>
        public IEnumerable<LeapSignature> GetSignaturesFromCustomXml(Microsoft.Office.Interop.Word.Document wordDocument)
        {
            List<LeapSignature> signatures = new List<LeapSignature>();
            // A missing signatures part is created empty, so a document with no signatures yields
            // an empty list.
            CustomXMLPart signaturesCustomPart = GetDocumentCustomPart(wordDocument, LEAP_SIGNATURES_CUSTOMXMLPART);
            for (int i = 1; i <= signaturesCustomPart.DocumentElement.ChildNodes.Count; i++)
            {
                if (!string.IsNullOrWhiteSpace(signaturesCustomPart.DocumentElement.ChildNodes[i].XML))
                {
                    LeapSignature sigToAdd = new LeapSignature();
                    sigToAdd.FieldName = signaturesCustomPart.DocumentElement.ChildNodes[i].SelectSingleNode(FIELD_NAME_NODE).Text;
                    sigToAdd.Path = signaturesCustomPart.DocumentElement.ChildNodes[i].SelectSingleNode("JsPath").Text;
                    sigToAdd.Id = signaturesCustomPart.DocumentElement.ChildNodes[i].SelectSingleNode(ID_NODE).Text;

                    signatures.Add(sigToAdd);
                }

            }
            return signatures;
        }

        /// <summary>
        /// Keeps one signature record for each merge field name still in the document, plus any
        /// signature mapped from a content control, and removes all the others in one Remove call.
        /// Example: records A and B both named "Sig1", record C named "Old", merge fields ["Sig1"]
        /// and no content-control mappings keep A and remove B and C.
        /// </summary>
        public void CleanUpMergeFieldSignatureCustomXml(
            Microsoft.Office.Interop.Word.Document wordDocument, List<string> signatureMergeFields)
        {
            IXmlConverter<LeapSignature> xmlConverter = XmlConverterFactory.GetXmlConverter<LeapSignature>();
            // One data store serves both the signature repository and GetContentControlSignatures,
            // so both read the same document.
            WordDocumentDataStore dataStore = new WordDocumentDataStore(wordDocument);

            EntityRepository<LeapSignature, WordDocumentDataStore> leapSignatureRepository = new EntityRepository<LeapSignature, WordDocumentDataStore>(xmlConverter, dataStore);
            var existingSignatures = leapSignatureRepository.List();                                                              // get all the signatures (might have extra signature with different names already in the XML so don't want to remove those)

            List<string> matchedSignatures = new List<string>();
            foreach (string field in signatureMergeFields)                                                                        // for each signature mergefield in the document ...find a matched signature in the custom xml to keep ...take the first one that matches in case there are duplicates
            {
                foreach (LeapSignature sig in existingSignatures.Where(a => a.FieldName == field))                                // if more than one then take the first one and delete the others
                {
                    // Because of this check, a merge field name listed twice keeps two records:
                    // the second pass skips the record already matched and takes the next one with
                    // that name.
                    if (!matchedSignatures.Contains(sig.Id))
                    {
                        matchedSignatures.Add(sig.Id);
                        break;                                                                                                    // only take the first one .... the custom xml should not have more than one per merge field anyway
                    }
                }
            }

            List<string> contentControlSignatures = GetContentControlSignatures(dataStore);                                       // get signatures saved as content controls  ...don't want to remove those either

            List<string> signitureIdsToRemove = new List<string>();
            foreach (LeapSignature sig in existingSignatures)                                                                     //everything else just remove so that the XML custom part only has signatures in the document (removed the signature merge field or replace the whole document or copied a section). 
            {
                if (!matchedSignatures.Contains(sig.Id) && !contentControlSignatures.Contains(sig.Id))
                {
                    signitureIdsToRemove.Add(sig.Id);
                }
            }
            // All ids go to the repository at once; when nothing is left to remove, the array is
            // empty.
            leapSignatureRepository.Remove(signitureIdsToRemove.ToArray());
        }

        private List<string> GetContentControlSignatures(WordDocumentDataStore dataStore)                                         // find all the signatures mapped in content controls in the current document 
        {
            EntityRepository<AlbeRel, WordDocumentDataStore> albeRelRepository = new EntityRepository<AlbeRel, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), dataStore);
            // Counts only AlbeRel records whose Mapping is non-empty and matches
            // JSPATH_SIGNATURE_SUFFIX_REGEX. Their AlbeRel ids are returned, and the caller
            // compares them directly with signature ids.
            return albeRelRepository.List().Where(x => !string.IsNullOrEmpty(x.Mapping) && Regex.IsMatch(x.Mapping, JSPATH_SIGNATURE_SUFFIX_REGEX)).Select(x => x.Id).ToList();
        }

        public CustomXMLPart GetSignaturesCustomPart(Microsoft.Office.Interop.Word.Document wordDocument)
        {
            return GetDocumentCustomPart(wordDocument, LEAP_SIGNATURES_CUSTOMXMLPART);
        }
        #region Public Members
        public Microsoft.Office.Core.CustomXMLPart GetWordCustomPart(Microsoft.Office.Interop.Word.Document wordDocument)
        {
            return GetDocumentCustomPart(wordDocument, LEAP_WORD_CUSTOMXMLPART);
        }

        public Microsoft.Office.Core.CustomXMLPart GetDocumentFieldsCustomPart(Microsoft.Office.Interop.Word.Document wordDocument)
        {
            return GetDocumentCustomPart(wordDocument, LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART);
        }

        /// <summary>
        /// Retrieves the custom Word part in a given Word document that match the namespace URI(Specific to LEAP)
        /// </summary>
        /// <param name="wordDocument">Microsoft Word document</param>
        /// <param name="nameSpaceUri">Namespace URI for Custom part</param>
        /// <returns>Custom Word part</returns>
        public Microsoft.Office.Core.CustomXMLPart GetDocumentCustomPart(Microsoft.Office.Interop.Word.Document wordDocument, string nameSpaceUri)
        {
            // Stays null when the namespace is unknown and no part exists, so callers must handle
            // a null result.
            CustomXMLPart customXmlPart = null;
            try
            {
                //call word method to find custom part
                CustomXMLPart foundPart = wordDocument.CustomXMLParts.Cast<CustomXMLPart>().Where(oPart => !oPart.BuiltIn).Where(oPart => oPart.NamespaceURI == nameSpaceUri).FirstOrDefault();

                // The first non-built-in part with an equal NamespaceURI is reused, so later calls
                // return the part this call creates instead of adding another.
                if (foundPart != null) return foundPart;

                // Each known namespace gets a part whose empty root element is in that namespace.
                // Any other namespace falls through, and the method returns null.
                switch (nameSpaceUri)
                {
                    case LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART:
                        // Type.Missing leaves the optional schema collection argument unset.
                        customXmlPart = wordDocument.CustomXMLParts.Add(
                            "<?xml version=\"1.0\" encoding=\"utf-8\" ?><AlbeRels xmlns=\"http://TalveRexumentFields.com\"></AlbeRels>",
                            Type.Missing);
                        break;
                    case LEAP_WORD_TABLE_FIELD_CUSTOMXMLPART:
                        customXmlPart = wordDocument.CustomXMLParts.Add(
                            "<?xml version=\"1.0\" encoding=\"utf-8\" ?><LEAPWordTableFields xmlns=\"http://LEAPWordTableFields.com\"></LEAPWordTableFields>",
                            Type.Missing);
                        break;
                    case LEAP_WORD_CUSTOMXMLPART:
                        customXmlPart = wordDocument.CustomXMLParts.Add(
                            "<?xml version=\"1.0\" encoding=\"utf-8\" ?><LEAPWordCustomPart xmlns=\"http://LEAPWordCustomPart.com\"></LEAPWordCustomPart>",
                            Type.Missing);
                        break;
                    case LEAP_SIGNATURES_CUSTOMXMLPART:
                        customXmlPart = wordDocument.CustomXMLParts.Add(
                            "<?xml version=\"1.0\" encoding=\"utf-8\" ?><LEAPSignatures xmlns=\"http://LEAPSignatures.com\"></LEAPSignatures>",
                            Type.Missing);
                        break;
                    case LEAP_EVENTS_CUSTOMXMLPART:
                        customXmlPart = wordDocument.CustomXMLParts.Add(
                            "<?xml version=\"1.0\" encoding=\"utf-8\" ?><LeapEvents xmlns=\"http://LeapEvents.com\"></LeapEvents>",
                            Type.Missing);
                        break;
                }
            }
            catch (Exception ex)
            {

                // Failures reach callers as ApplicationException carrying only the original
                // message.
                throw new ApplicationException(ex.Message);
            }

            return customXmlPart;

        }

        /// <summary>
        /// Copy the Fields Xml part from source to destination word file
        /// </summary>
        /// <param name="toDocument">Microsoft Word document where the custom xml part will be copied</param>
        /// <param name="documentFieldsXml">The XML data to be used (The AlbeRels custom part)</param>
        public void CopyDocumentXml(Microsoft.Office.Interop.Word.Document toDocument, string documentFieldsXml)
        {
            try
            {
                // determine which xml name space to use
                string[] xmlDetails = XmlDetails(documentFieldsXml);
                string nameSpaceUri = xmlDetails[0];
                string xPathToUse = xmlDetails[1];

                // Both values come back empty when neither namespace string occurs, so nothing is
                // copied.
                if (string.IsNullOrWhiteSpace(nameSpaceUri) || string.IsNullOrWhiteSpace(xPathToUse)) return;

                CopyDocumentXmlByNameSpace(toDocument, documentFieldsXml, nameSpaceUri, xPathToUse);
            }
            catch (Exception ex)
            {

                throw new ApplicationException(ex.Message);
            }

        }

        /// <summary>
        /// Get the xml name space and path from which to copy the document fields part.
        /// </summary>
        /// <param name="xmlDocument">The xml document to determine which namespace to use.</param>
        /// <returns>Array containing a name space and xPath.</returns>
        private static string[] XmlDetails(string xmlDocument)
        {
            // A plain substring search in the listed order, so text containing both namespace
            // strings is treated as table fields. Text holding only
            // LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART matches the second entry and gets
            // ALBERELS_ROOT_XPATH.
            string nameSpace = new[] { LEAP_WORD_TABLE_FIELD_CUSTOMXMLPART, LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART }
                .FirstOrDefault(xmlDocument.Contains);

            string xpath = string.Empty;
            switch (nameSpace)
            {
                case LEAP_WORD_TABLE_FIELD_CUSTOMXMLPART:
                    xpath = LEAPWORDTABLEFIELDS_ROOT_XPATH;
                    break;
                case LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART:
                    xpath = ALBERELS_ROOT_XPATH;
                    break;
            }

            // FirstOrDefault gives null when nothing matches. The null becomes an empty string so
            // the caller's check sees two empty values.
            return new[]
            {
                !string.IsNullOrEmpty(nameSpace) ? nameSpace : string.Empty,
                xpath
            };
        }

        /// <summary>
        /// Gets or creates the target part, then appends each top-level node of the given XML under
        /// the root selected by xPathToUse. The given root element itself is not copied. Existing
        /// children of the target stay, so copying the same XML twice adds each child twice.
        /// </summary>
        private void CopyDocumentXmlByNameSpace(Microsoft.Office.Interop.Word.Document toDocument, string documentFieldsXml, string nameSpaceUri, string xPathToUse)
        {
            try
            {
                CustomXMLPart docFieldsPart = GetDocumentCustomPart(toDocument, nameSpaceUri);

                if (docFieldsPart == null) return;

                // Malformed text makes Parse throw, and the catch below rewraps that as
                // ApplicationException.
                XElement xEl = XElement.Parse(documentFieldsXml);
                CustomXMLNode oCustomNode = docFieldsPart.SelectSingleNode(xPathToUse);

                // should only copy the XML within the 
                // parent node so that we don't duplicate the parent nodes
                if (xEl.Nodes().Count() > 0)
                {
                    // DisableFormatting serializes each node without added indentation before it
                    // is appended as a subtree.
                    foreach (var x in xEl.Nodes())
                        oCustomNode.AppendChildSubtree(x.ToString(SaveOptions.DisableFormatting));
                }
            }
            catch (Exception ex)
            {
                throw new ApplicationException(ex.Message);
            }

        }

        /// <summary>
        /// Copy the All the custom Xml parts from source to destination word file
        /// </summary>
        /// <param name="fromDocument">Take custom parts out of this document</param>
        /// <param name="toDocument">Microsoft Word document where the custom xml parts will be copied</param>
        public void CopyCustomXmlParts(Microsoft.Office.Interop.Word.Document fromDocument, Microsoft.Office.Interop.Word.Document toDocument)
        {
            try
            {
                var xmlParts = fromDocument.CustomXMLParts.Cast<CustomXMLPart>();

                string[] xmlPartNamespacesToMove = new[] { LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART };
                foreach (string xmlPartNamespace in xmlPartNamespacesToMove)
                {
                    CustomXMLPart customXmlPart = xmlParts.FirstOrDefault(part => part.NamespaceURI == xmlPartNamespace);
                    if (customXmlPart != null)
                        CopyXmlParts(customXmlPart, toDocument, xmlPartNamespace);
                }
            }
            catch (Exception ex)
            {

                throw new ApplicationException(ex.Message);
            }
        }

        /// <summary>
        /// If the target already has a part with this namespace, each non-blank child of the source
        /// root is appended under the target's root, merging the records. Otherwise the whole
        /// source part is added as a new part in one call.
        /// </summary>
        private void CopyXmlParts(CustomXMLPart customXmlPart, Document toDocument, string nameSpaceUri)
        {
            if (toDocument.CustomXMLParts.SelectByNamespace(nameSpaceUri).Count > 0)
            {
                foreach (CustomXMLNode node in customXmlPart.DocumentElement.ChildNodes)
                {
                    if (string.IsNullOrWhiteSpace(node.XML)) continue;
                    // Looked up again for each child; with a part already present it returns that
                    // same part every time.
                    CustomXMLPart xmlPart = GetDocumentCustomPart(toDocument,
                        customXmlPart.NamespaceURI);

                    // The part path is cut after the first "]/", keeping the closing bracket. A
                    // node path such as "/ns0:AlbeRels[1]/ns0:AlbeRel-7[1]" becomes
                    // "/ns0:AlbeRels[1]", so each child is appended under the matching root of
                    // the target part.
                    string xpath = node.XPath.Substring(0, node.XPath.IndexOf("]/", StringComparison.Ordinal) + 1);
                    // node.XML is the child's full markup, so the appended subtree keeps its
                    // attributes and descendants.
                    xmlPart.SelectSingleNode(xpath).AppendChildSubtree(node.XML);

                }
            }
            else
            {
                // Parsing and re-serializing with DisableFormatting drops indentation before the
                // part is added.
                toDocument.CustomXMLParts.Add(
                        XElement.Parse(customXmlPart.XML).ToString(SaveOptions.DisableFormatting),
                        Type.Missing);
            }
        }


        /// <summary>
        /// Writes the new-fields flag element under the root of the word custom part. Nothing is
        /// written unless customPart is the LEAP_WORD_CUSTOMXMLPART part.
        /// </summary>
        public void AddNewFieldFlagToWordCustomPart(Microsoft.Office.Core.CustomXMLPart customPart, string value)
        {
            WriteOneElement(customPart, NEW_FIELDS_DOCUMENT, value);
        }
        /// <summary>
        /// Writes Single Element to CustomXmlPart
        /// </summary>
        /// <param name="oLEAPCustomPart">LEAP Word Custom Part</param>
        /// <param name="sElementName">Name of new element</param>
        /// <param name="sElementVal">Value of new element</param>
        static void WriteOneElement(Microsoft.Office.Core.CustomXMLPart oLEAPCustomPart, string sElementName, string sElementVal)
        {
            Microsoft.Office.Core.CustomXMLNode oCustomNode = null;
            Microsoft.Office.Core.CustomXMLNode customNodeToLook = null;
            try
            {
                // A null part or a part in another namespace is ignored, so the element cannot
                // land in a different part.
                if (oLEAPCustomPart == null || oLEAPCustomPart.NamespaceURI != LEAP_WORD_CUSTOMXMLPART) return;

                oCustomNode = oLEAPCustomPart.SelectSingleNode(LEAPWORDCUSTOMPART_ROOT_XPATH);
                // The unprefixed step matches an element in no namespace. AddNode below creates
                // exactly that with an empty namespace URI, so a second call updates the first
                // element instead of adding another.
                customNodeToLook = oLEAPCustomPart.SelectSingleNode(LEAPWORDCUSTOMPART_ROOT_XPATH + "/" + sElementName + "[1]");
                // Characters not allowed in XML are dropped, and null becomes empty. Example:
                // "yes" followed by a U+0001 character becomes "yes".
                sElementVal = (!string.IsNullOrEmpty(sElementVal) == true) ? new String(sElementVal.Where(XmlConvert.IsXmlChar).ToArray()) : "";
                if (customNodeToLook == null)
                {
                    oLEAPCustomPart.AddNode(oCustomNode, sElementName, "", null, MsoCustomXMLNodeType.msoCustomXMLNodeElement, sElementVal);
                }
                else
                    customNodeToLook.Text = sElementVal;

            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Update all of the document field values to the given documents custom xml part
        /// </summary>
        /// <param name="wordDocument">Updated document</param>
        /// <param name="matterJson">JSON with the matter data used in the document</param>
        /// <param name="fieldFormatter">the formatter for the fields</param>
        public void UpdateDocumentFieldsCustomPart(Microsoft.Office.Interop.Word.Document wordDocument, string matterJson, ISelriTixter fieldFormatter, bool excludeApiTables)
        {
            // Deserializing and then calling FromObject yields a JObject. A top-level JSON array
            // makes FromObject throw before any node is touched.
            var matterJsonObject = JObject.FromObject(JsonConvert.DeserializeObject(matterJson));
            // The part is created if missing; it then has no children, and nothing changes.
            foreach (CustomXMLNode node in GetDocumentCustomPart(wordDocument, LEAP_DOCUMENT_FIELDS_CUSTOMXMLPART).DocumentElement.ChildNodes)
            {
                try
                {
                    // Mapping is read as an attribute. A node without it throws here and is
                    // skipped by the catch.
                    string jsPath = node.SelectSingleNode("@Mapping").Text;

                    // This if statement deals with the table linking on document finalization
                    if (excludeApiTables && XmlUtils.IsPathApiTable(jsPath))
                        continue;

                    // jsPath uses SelectToken syntax: "matter.name" on {"matter":{"name":"abc"}}
                    // gives "abc".
                    JToken matterJToken = GetTokenFromMatterJson(matterJsonObject, jsPath);
                    string value = string.Empty;
                    if (jsPath != string.Empty && matterJToken != null && !(matterJToken.Type == JTokenType.Object || matterJToken.Type == JTokenType.Array))
                        value = matterJToken.ToString();

                    CustomXMLNode rawValueNode = node.SelectSingleNode("@RawValue");
                    string type = node.SelectSingleNode("@Type").Text;
                    // Vertical-tab characters, which Word uses for manual line breaks, become the
                    // platform newline before the value is stored.
                    value = CleanUpValue(value);

                    string format = node.SelectSingleNode("@Format").Text;
                    rawValueNode.Text = value;
                    // The formatter gets the cleaned raw value, the node's Format attribute and an
                    // empty third argument. RawValue keeps the unformatted text alongside it.
                    node.Text = fieldFormatter.GetFormattedValue(value, format, "");
                }
                catch (Exception ex)
                {

                }
            }
        }

        /// <summary>
        /// Returns null both when the path matches nothing and when SelectToken throws, for example
        /// on a malformed path.
        /// </summary>
        public JToken GetTokenFromMatterJson(JObject matterJson, string jsPath)
        {
            try
            {
                return matterJson.SelectToken(jsPath);
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Replaces each vertical tab with Environment.NewLine; value must not be null.
        /// </summary>
        public static string CleanUpValue(string value)
        {
            return value.Replace("\u000B", Environment.NewLine);
        }
        /// <summary>
        /// Collects the distinct FieldId values of LEAPJsPath field nodes whose TableId and
        /// FileOrder equal the given pair, in document order. Example: nodes (T1, "1", f1), (T1, no
        /// FileOrder, f2) and (T1, "2", f3) with oldTableId T1 and oldFileOrder "1" give [f1, f2].
        /// </summary>
        public IList<string> GetFieldsToReplace(IDataStore dataStore, string oldTableId, string oldFileOrder)
        {
            List<string> fields = new List<string>();

            // The part is fetched from the data store by the AlbeRels namespace in the converter
            // config. Anything that is not a CustomXMLPart, null included, yields the empty list.
            CustomXMLPart customPart = dataStore.GetCustomXmlPart(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace) as CustomXMLPart;
            if (customPart == null) return fields;

            foreach (CustomXMLNode fieldNode in customPart.DocumentElement.ChildNodes)
            {
                if (string.IsNullOrWhiteSpace(fieldNode.XML)) continue;

                // Other mapping types are skipped. Remaining nodes need TableId and FieldId
                // attributes; only FileOrder may be absent.
                string fieldMappingType = fieldNode.SelectSingleNode("@MappingType").Text;
                if (fieldMappingType != "LEAPJsPath") continue;


                string tableId = fieldNode.SelectSingleNode("@TableId").Text;
                string fileOrder = fieldNode.SelectSingleNode("@FileOrder")?.Text;
                if (string.IsNullOrEmpty(fileOrder)) fileOrder = "1"; // older table fields don't have this node, default to 1

                if (tableId == oldTableId && fileOrder == oldFileOrder)
                {
                    string fieldId = fieldNode.SelectSingleNode("@FieldId").Text;

                    // A field id that occurs on several nodes is listed once.
                    if (!fields.Contains(fieldId))
                        fields.Add(fieldId);
                }
            }
            return fields;
        }

        /// <summary>
        /// Re-points each LEAPJsPath field of the old table and file order. TableId and FileOrder
        /// take the new values, Mapping becomes dictJSPaths[FieldId], and the table prefix of
        /// FieldName becomes newTableDocName. dictJSPaths must hold an entry for each FieldId that
        /// GetFieldsToReplace would return for the same old pair.
        /// </summary>
        public void ReplaceReferences(IDataStore dataStore, string oldTableId, string oldFileOrder, string newTableId, string newFileOrder,
            Dictionary<string, string> dictJSPaths, string newTableDocName)
        {
            CustomXMLPart customPart = dataStore.GetCustomXmlPart(XmlConverterFactory.AlbeRelsConfig.XmlNameSpace) as CustomXMLPart;
            if (customPart == null) return;

            foreach (CustomXMLNode fieldNode in customPart.DocumentElement.ChildNodes)
            {
                try
                {
                    if (string.IsNullOrWhiteSpace(fieldNode.XML)) continue;

                    string fieldMappingType = fieldNode.SelectSingleNode("@MappingType").Text;
                    if (fieldMappingType != "LEAPJsPath") continue;


                    var tableIdAttr = fieldNode.SelectSingleNode("@TableId");
                    var fileOrderAttr = fieldNode.SelectSingleNode("@FileOrder");
                    var fieldNameAttr = fieldNode.SelectSingleNode("@FieldName");
                    // Only nodes that match both the old table id and the old file order are
                    // rewritten. A missing FileOrder attribute is treated as file order "1",
                    // as in GetFieldsToReplace.
                    string fileOrder = fileOrderAttr?.Text;
                    if (string.IsNullOrEmpty(fileOrder)) fileOrder = "1";
                    if (tableIdAttr.Text == oldTableId && fileOrder == oldFileOrder)
                    {

                        tableIdAttr.Text = newTableId;
                        // Older nodes have no FileOrder attribute, so it is added instead of set.
                        if (fileOrderAttr != null)
                            fileOrderAttr.Text = newFileOrder;
                        else
                            customPart.AddNode(fieldNode, FILE_ORDER_NODE, "", null, MsoCustomXMLNodeType.msoCustomXMLNodeAttribute, newFileOrder);

                        string fieldId = fieldNode.SelectSingleNode("@FieldId").Text;
                        fieldNode.SelectSingleNode("@Mapping").Text = dictJSPaths[fieldId];

                        // update field name
                        UpdateFieldName(fieldNameAttr, newTableDocName);
                    }
                }
                catch { }
            }
        }


        /// <summary>
        /// Replaces only the text before the first dot. Example: "OldTable.amount.total" with
        /// newTableDocName "NewTable" becomes "NewTable.amount.total". A name without a dot, or an
        /// empty newTableDocName, leaves the text as it is.
        /// </summary>
        private void UpdateFieldName(CustomXMLNode fieldNameNode, string newTableDocName)
        {
            //update field name
            if (!string.IsNullOrEmpty(newTableDocName) && fieldNameNode != null && !string.IsNullOrEmpty(fieldNameNode.Text))
            {
                // <leapWordTable name>.variableName ==> need to only split once in case the variable has a .
                string[] fieldNameArray = fieldNameNode.Text.Split(new[] { '.' }, 2);
                if (fieldNameArray.Length == 2)
                    fieldNameNode.Text = newTableDocName + "." + fieldNameArray[1];
            }
        }

        #region handle deleting custom xml parts and contentControls

        /// <summary>
        /// Removes every content control the utility returns. Delete(false) keeps each control's
        /// contents in the document as plain text. A control that fails to delete does not stop the
        /// others, while a failure in listing the controls is rethrown as ApplicationException.
        /// </summary>
        public void ConvertAllContentControlsToText(Microsoft.Office.Interop.Word.Document wordDocument)
        {

            try
            {
                IList<ContentControl> allControls = ContentControlUtils.GetAllContentControls(wordDocument);

                if (allControls.Count > 0)
                {
                    foreach (ContentControl contentControl in allControls)
                    {
                        try
                        {
                            contentControl.Delete(false);
                        }
                        catch (Exception ex)
                        {
                        }

                    }
                }
            }
            catch (Exception ex)
            {

                throw new ApplicationException(ex.Message);
            }


        }

        /// <summary>
        /// Same as ConvertAllContentControlsToText, limited to the controls
        /// GetAllLEAPContentControls returns.
        /// </summary>
        public void ConvertLEAPContentControlsToText(Microsoft.Office.Interop.Word.Document wordDocument)
        {

            try
            {
                IList<ContentControl> leapAllControls = ContentControlUtils.GetAllLEAPContentControls(wordDocument);

                if (leapAllControls.Count > 0)
                {
                    foreach (ContentControl leapContentControl in leapAllControls)
                    {
                        try
                        {
                            leapContentControl.Delete(false);
                        }
                        catch (Exception ex)
                        {
                        }

                    }
                }
            }
            catch (Exception ex)
            {

                throw new ApplicationException(ex.Message);
            }


        }

        /// <summary>
        /// Removes every non-built-in part, not only this class's namespaces. The collection is
        /// copied to a list first, so deleting parts does not disturb the enumeration.
        /// </summary>
        public void DeleteAllCustomXmlPart(Microsoft.Office.Interop.Word.Document wordDocument)
        {
            foreach (CustomXMLPart xmlPart in wordDocument.CustomXMLParts.Cast<CustomXMLPart>().ToList())
                if (!xmlPart.BuiltIn) xmlPart.Delete();
        }

        /// <summary>
        /// Deletes, in turn, the part GetDocumentCustomPart returns for each namespace. The first
        /// exception ends the loop and is not passed on.
        /// </summary>
        private void DeleteCustomXmlPartsByNamespace(Document wordDocument, IEnumerable<string> xmlPartNamespacesToDelete)
        {
            try
            {
                foreach (string xmlPartNamespace in xmlPartNamespacesToDelete)
                    GetDocumentCustomPart(wordDocument, xmlPartNamespace).Delete();
            }
            catch (Exception ex)
            {
            }
        }

        #endregion///////////

        #endregion

        #region PRIVATE MEMBERS

        /// <summary>
        /// Builds a flat object keyed by the path strings themselves, each holding the token's text
        /// or an empty string. Unlike UpdateDocumentFieldsCustomPart, object and array tokens keep
        /// their JSON text. A path listed twice makes Add throw.
        /// </summary>
        private JObject GetValues(string[] jsPaths, JObject matterJson)
        {
            JObject jObj = new JObject();
            foreach (string jsPath in jsPaths)
            {
                JToken matterJToken = GetTokenFromMatterJson(matterJson, jsPath);
                string value = string.Empty;
                if (matterJToken != null)
                    value = matterJToken.ToString();

                jObj.Add(jsPath, value);
            }
            return jObj;
        }

        /// <summary>
        /// Deletes the first child of the part whose Id attribute equals fieldId, unless that child
        /// is marked as inside a conditional field. Exceptions are absorbed, so a missing id is a
        /// no-op.
        /// </summary>
        public void CleanUpDeletedField(string fieldId, CustomXMLPart customPart)
        {
            try
            {
                // Children without an Id attribute are passed over by the null check.
                CustomXMLNode node = customPart.DocumentElement.ChildNodes.Cast<CustomXMLNode>().Where(field => field.SelectSingleNode(@"@Id") != null && field.SelectSingleNode(@"@Id").NodeValue.ToString() == fieldId).FirstOrDefault();
                if (node != null)
                {
                    CustomXMLNode conditionalFieldNode = node.SelectSingleNode(@"@IsInConditionalField");
                    // A field inside a conditional field is kept here.
                    // CleanupUnusedAlbeRelsCustomXml removes such fields later, once the ones
                    // still in use are known.
                    if (conditionalFieldNode != null && conditionalFieldNode.NodeValue.ToString() == "true")
                    {
                        // we should not be removing the field info if it's in a conditional field
                        return;// Note: If it is in a conditional field, we will have to CleanUp the ones that were Deleted later, so just go on
                    }
                    // The marker must be exactly "true"; any other value, "True" included, lets
                    // the node be deleted here.
                    node.Delete();
                }
            }
            catch (Exception ex)
            {

            }

        }
        #endregion

        public CustomXMLPart GetLeapEventsCustomPart(Document wordDocument)
        {
            return GetDocumentCustomPart(wordDocument, LEAP_EVENTS_CUSTOMXMLPART);
        }

        /// <summary>
        /// Resets the events part by removing each element child of its root and the root's
        /// currentEventId attribute, leaving the empty root in place. The part is created first if
        /// it is missing.
        /// </summary>
        public void DeleteLeapEventsChildren(Document wordDocument)
        {
            CustomXMLPart leapEventsCustomPart = GetLeapEventsCustomPart(wordDocument);

            if (leapEventsCustomPart == null) return;
            DeleteCustomPartChildren(leapEventsCustomPart);
            DeleteCustomPartAttribute(leapEventsCustomPart, "currentEventId");
        }

        private void DeleteCustomPartChildren(CustomXMLPart customXMLPart)
        {
            CustomXMLNode root = customXMLPart.DocumentElement;

            if (root == null) return;

            // ToList snapshots the children before any deletion. Only element nodes are deleted,
            // so text or comment children remain.
            foreach (CustomXMLNode child in root.ChildNodes.Cast<CustomXMLNode>().ToList())
            {
                if (child.NodeType == MsoCustomXMLNodeType.msoCustomXMLNodeElement)
                    child.Delete();
            }
        }

        private void DeleteCustomPartAttribute(CustomXMLPart customXMLPart, string attributeName)
        {
            CustomXMLNode root = customXMLPart.DocumentElement;

            if (root == null) return;

            // Attributes are matched by BaseName, the local name without any prefix.
            foreach (CustomXMLNode attribute in root.Attributes)
            {
                if (attribute.BaseName == attributeName)
                    attribute.Delete();
            }

        }
    }
}
