using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Utilities.Extensions;
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ElriZa.Content.Interop
{
    /// <summary>
    /// Conditional fields in a live document: a rich-text content control tagged "LEAPConditionalField_id" shows
    /// one of the field's contents (Base64 WordOpenXML kept in the LEAPConditionalFields part); the fields inside
    /// those contents are AlbeRels bound to the TalveRexumentFields part.
    /// </summary>
    public class ConditionalFieldContentControlService : IConditionalFieldContentControlService
    {
        private static string TagOf(string id) => ContentControlUtils.CONDITIONALFIELD_TAG + "_" + id;

        private static EntityRepository<LeapConditionalField, WordDocumentDataStore> Repository(Document wordDocument) =>
            new EntityRepository<LeapConditionalField, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapConditionalField>(), new WordDocumentDataStore(wordDocument));

        public ContentControl AddConditionalFieldControl(Document wordDocument, LeapConditionalField conditionalField, Range rng, int position = -1)
        {
            AddOrUpdateConditionalFieldCustomXml(wordDocument, conditionalField, position);
            var contentControl = wordDocument.ContentControls.Add(WdContentControlType.wdContentControlRichText, rng);
            BindConditionalField(wordDocument, contentControl, conditionalField.Id);
            return contentControl;
        }

        public void AddOrUpdateConditionalFieldCustomXml(Document wordDocument, LeapConditionalField conditionalField, int position = -1)
            => Repository(wordDocument).AddOrUpdate(conditionalField, conditionalField.Id, position);

        /// <summary>Makes the control the one of the conditional field with this id (tag, title, bounding box).</summary>
        public void BindConditionalField(Document wordDocument, ContentControl contentControl, string id)
        {
            contentControl.Tag = TagOf(id);
            contentControl.Title = Repository(wordDocument).Get(id)?.Name ?? contentControl.Title;
            contentControl.Appearance = WdContentControlAppearance.wdContentControlBoundingBox;
        }

        /// <summary>Maps again every field inside a conditional field that lost its mapping (its tag holds the XPath).</summary>
        public void FixBindingOfConditionalFields(Document document)
        {
            var contentControlService = new ContentControlService();
            foreach (var conditional in ContentControlUtils.GetAllLEAPConditionalFieldContentControls(document))
                foreach (ContentControl cc in conditional.Range.ContentControls)
                {
                    var xPath = ContentControlUtils.ParseContentControlTag(cc.Tag)?.Value<string>("xPath");
                    if (!cc.XMLMapping.IsMapped && !string.IsNullOrEmpty(xPath))
                        contentControlService.BindContentControl(document, cc, xPath, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);
                }
        }

        /// <summary>The ids of the fields (content controls) that the contents of all conditional fields hold.</summary>
        public List<string> GetConditionalFieldsFieldsList(Document wordDocument)
        {
            var contents = Repository(wordDocument).List().SelectMany(f => f.ConditionalValues.Select(v => v.Value).Concat(new[] { f.DefaultValue }));
            var ids = new List<string>();
            foreach (var content in contents.Where(c => !string.IsNullOrEmpty(c)))
                foreach (Match tag in Regex.Matches(content.Base64Decode(), "<w:tag w:val=\"([^\"]*)\""))
                {
                    var id = ContentControlUtils.ParseIdOnTag(System.Net.WebUtility.HtmlDecode(tag.Groups[1].Value));
                    if (!string.IsNullOrEmpty(id) && !ids.Contains(id)) ids.Add(id);
                }
            return ids;
        }

        /// <summary>The start of the first of these conditional fields found in the document, or null.</summary>
        public Range GetInsertionPoint(Document wordDocument, List<LeapConditionalField> conditionalFields)
        {
            var cc = conditionalFields.Select(f => GetConditionalContentControl(wordDocument, f.Id)).FirstOrDefault(c => c != null);
            if (cc == null) return null;
            var range = cc.Range.Duplicate;
            range.Collapse(WdCollapseDirection.wdCollapseStart);
            return range;
        }

        /// <summary>Shows in each conditional field the content its ValueIndex selects (-1: the default).</summary>
        public void LoadConditionalValues(Document document)
        {
            foreach (var field in Repository(document).List())
            {
                var value = field.ValueIndex >= 0 && field.ValueIndex < field.ConditionalValues.Count ? field.ConditionalValues[field.ValueIndex].Value : field.DefaultValue;
                if (GetConditionalContentControl(document, field.Id) != null)
                    LoadValueToContentControl(document, field.Id, value ?? string.Empty);
            }
            FixBindingOfConditionalFields(document);
        }

        /// <summary>value is Base64 WordOpenXML; empty clears the control.</summary>
        public void LoadValueToContentControl(Document wordDocument, string id, string value)
        {
            var cc = GetConditionalContentControl(wordDocument, id);
            if (cc == null) return;
            if (string.IsNullOrEmpty(value)) cc.Range.Text = string.Empty;
            else cc.Range.InsertXML(value.Base64Decode());
        }

        public string ReadContentControlWordOpenXml(Document wordDocument, string id) => GetConditionalContentControl(wordDocument, id)?.Range.WordOpenXML;

        /// <summary>The control's content as Base64 WordOpenXML, the form the conditional values are kept in.</summary>
        public string ReadValueFromContentControl(Document wordDocument, string id) => ReadContentControlWordOpenXml(wordDocument, id)?.Base64Encode();

        public void RemoveConditionalFieldControl(Document wordDocument, string id)
        {
            GetConditionalContentControl(wordDocument, id)?.Delete(false);
            RemoveConditionalFieldCustomXml(wordDocument, id);
        }

        public void RemoveConditionalFieldCustomXml(Document wordDocument, string id) => Repository(wordDocument).Remove(id);

        public ContentControl SelectContentControl(Document wordDocument, string id)
        {
            var cc = GetConditionalContentControl(wordDocument, id);
            if (cc != null) ContentControlUtils.SelectContentControl(wordDocument, cc);
            return cc;
        }

        /// <summary>Stores value (Base64 WordOpenXML) as the field's content number valueIndex, or as its default for -1.</summary>
        public void SetConditionalFieldValueInCustomXml(Document wordDocument, string id, string value, int valueIndex)
        {
            var repository = Repository(wordDocument);
            var field = repository.Get(id);
            if (field == null) return;
            if (valueIndex >= 0 && valueIndex < field.ConditionalValues.Count) field.ConditionalValues[valueIndex].Value = value;
            else field.DefaultValue = value;
            repository.AddOrUpdate(field, id);
        }

        public void UpdateContentControlName(Document wordDocument, string id, string name)
        {
            var cc = GetConditionalContentControl(wordDocument, id);
            if (cc != null) cc.Title = name;
        }

        public ContentControl GetConditionalContentControl(Document wordDocument, string id) =>
            ContentControlUtils.GetAllLEAPConditionalFieldContentControls(wordDocument).FirstOrDefault(cc => ContentControlUtils.ParseIdOnTag(cc.Tag) == id);
    }
}
