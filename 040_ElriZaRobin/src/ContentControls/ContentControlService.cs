/*
 * Saves a field into the Word document's own custom XML, then adds a text or checkbox content
 * control for it. The control is bound by XML mapping to that field's element and gets a JSON tag
 * that describes the field. The field's XML is written before the control is created and bound to
 * an XPath in the part for the configured namespace.
 */
using System.Dynamic;
using System.Runtime.InteropServices.ComTypes;
using ElriZa.Content;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Word;
using ElriZa.Content.Contracts;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElriZa.Robin.ContentControls
{
    public class ContentControlService
    {
        #region Constants

        private const string ALBEREL = "AlbeRel";
        private const string PLACEHOLDERTEXT = " ";

        #endregion

        /// <summary>
        /// Returns the new control with its tag set. When range is null, the control is added
        /// without a range, so Word chooses where it goes.
        /// </summary>
        public ContentControl InsertTalveRexumentField(ITalveRexumentInfo talveRexumentInfo, AlbeRel field, bool insertAsCheckbox, Range range = null)
        {
            AddAlbeRelCustomXml(talveRexumentInfo.WordDocument, field);
            var controlType = insertAsCheckbox ? WdContentControlType.wdContentControlCheckBox : WdContentControlType.wdContentControlText;
            var contentControl = CreateContentControl(talveRexumentInfo.WordDocument, field.Id, field.Mapping, range, controlType);

            // Add AlbeRel json mapping properties for later inserting into Tag 
            var albeRelTag = CreateTalveRexumentFieldTag(field);
            // These key names and their casing make up the Tag's JSON. "type" always holds
            // AlbeRel.
            contentControl.Tag = JsonConvert.SerializeObject(albeRelTag);

            return contentControl;
        }

        /// <summary>
        /// Both "xPath" and "mapping" hold field.Mapping. "jsPath" holds the name of MappingType.
        /// </summary>
        private JObject CreateTalveRexumentFieldTag(AlbeRel field)
        {
            var albeRel = new JObject();
            albeRel.Add("tableId", field.TableId);
            albeRel.Add("fieldId", field.FieldId);
            albeRel.Add("fileOrder", field.FileOrder);
            albeRel.Add("Id", field.Id);
            albeRel.Add("xPath", field.Mapping);
            albeRel.Add("type", ALBEREL);
            albeRel.Add("jsPath", field.MappingType.ToString());
            albeRel.Add("mapping", field.Mapping);
            return albeRel;
        }

        private void AddAlbeRelCustomXml(Document wordDocument, AlbeRel albeRel)
        {
            // Builds a new service stack on each call, backed by a data store over this document,
            // so the field is stored inside the document itself.
            var albeRelService = new AlbeRelService(new EntityRepository<AlbeRel, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<AlbeRel>(), new WordDocumentDataStore(wordDocument)));
            albeRelService.AddOrUpdate(albeRel);
        }

        private ContentControl CreateContentControl(Document wordDocument, string fieldId, string contentControlTitle, Range range = null,  WdContentControlType contentControlType = WdContentControlType.wdContentControlText)
        {
            // The range argument is passed only when one was given.
            var contentControl = range == null ? wordDocument.ContentControls.Add(contentControlType) : wordDocument.ContentControls.Add(contentControlType, range);
            // For example, a field Id of "12" maps to //AlbeRel-12.
            var xpath = $"//AlbeRel-{fieldId}";
            // The namespace comes from the shared AlbeRels configuration, the same one used to
            // look up the custom XML part.
            BindContentControl(wordDocument, contentControl, xpath, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);
            // The title shows the field's Mapping string.
            contentControl.Title = contentControlTitle;
            // The control and its contents stay unlocked so users can edit or delete them.
            contentControl.LockContentControl = false;
            contentControl.LockContents = false;
            contentControl.MultiLine = true;
            // A single-space placeholder makes an empty control look blank instead of showing
            // Word's default prompt.
            contentControl.SetPlaceholderText(null, null, PLACEHOLDERTEXT);

            return contentControl;
        }

        private void BindContentControl(Document wordDocument, ContentControl oContentControl, string xpath, string xmlNamespace)
        {
            // SetMapping needs the Office Core CustomXMLPart type, so the part is cast to it.
            var partForNamespace = (Microsoft.Office.Core.CustomXMLPart)new WordDocumentDataStore(wordDocument).GetCustomXmlPart(xmlNamespace);
            // The namespace is declared under the prefix ns0 and passed as the prefix mapping
            // string.
            oContentControl.XMLMapping.SetMapping(xpath, $"xmlns:ns0='{xmlNamespace}'", partForNamespace);
        }
    }
}
