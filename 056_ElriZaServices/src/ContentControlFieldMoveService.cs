/*
 * Keeps the IsInConditionalField flag of a stored AlbeRel or LeapTableField in step with where its
 * content control now sits. OnMoved reads the control's tag to pick the field type and Id, then
 * decides the flag from the parent control. SetIsInConditionalFieldProperty loads the matching
 * entity through ContentControlService and writes it back to the document's custom XML only when
 * the flag changes.
 */
using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using Word = Microsoft.Office.Interop.Word;
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Content.Repository;
using ElriZa.Content.Interop;

namespace ElriZa.Services
{
    public class ContentControlFieldMoveService : IContentControlFieldMoveService
    {
        /// <summary>
        /// Sets IsInConditionalField property of AlbeRels/LeapTableFields after cut/paste
        /// </summary>
        public void OnMoved(Word.ContentControl cc, Word.Document document)
        {
            // Return if not bound.
            if (string.IsNullOrEmpty(cc.Tag))
                return;

            // Determine field type.
            string fieldType;
            // The AlbeRels name is tested first, so a tag that contains both element names is
            // treated as an AlbeRel.
            if (cc.Tag.Contains(XmlConverterFactory.AlbeRelsConfig.ElementName))
            {
                fieldType = XmlConverterFactory.AlbeRelsConfig.ElementName;
            }
            else if (cc.Tag.Contains(XmlConverterFactory.LeapTableFieldsConfig.ElementName))
            {
                fieldType = XmlConverterFactory.LeapTableFieldsConfig.ElementName;
            }
            else
            {
                // Tags that name neither field type are left alone.
                return;
            }

            var ccTagReader = new JObjectReader();
            // A top-level control is outside any conditional field, so the flag is cleared. A
            // control whose parent tag starts with the conditional-fields element name gets the
            // flag set. A control under any other parent changes nothing.
            if (cc.ParentContentControl == null)
            {
                JObject tagObject = ContentControlUtils.ParseContentControlTag(cc.Tag);
                // When no tag object comes back, no update is made.
                if(tagObject!=null)
                {
                    var id = ccTagReader.ReadProperty(tagObject, "Id");
                    SetIsInConditionalFieldProperty(document, id, fieldType, false);
                }
            }
            else if(!string.IsNullOrEmpty(cc.ParentContentControl.Tag) && cc.ParentContentControl.Tag.StartsWith(XmlConverterFactory.LeapConditionalFieldsConfig.ElementName))
            {
                JObject tagObject = ContentControlUtils.ParseContentControlTag(cc.Tag);
                if(tagObject != null)
                {
                    var id = ccTagReader.ReadProperty(tagObject, "Id");
                    SetIsInConditionalFieldProperty(document, id, fieldType, true);
                }
            }
        }

        /// <summary>
        /// Reads the field from document, sets IsInConditionalField property and updates the document
        /// </summary>
        private void SetIsInConditionalFieldProperty(Word.Document document, string id, string fieldType, bool isInConditionalField)
        {
            IContentControlService contentControlService = new ContentControlService();
            if (fieldType == XmlConverterFactory.AlbeRelsConfig.ElementName)
            {
                var albeRel = contentControlService.GetAlbeRel(document, id);
                // Writing back only when the flag differs avoids rewriting the custom XML on every
                // move; an Id with no stored entity is ignored.
                if (albeRel != null && albeRel.IsInConditionalField != isInConditionalField)
                {
                    albeRel.IsInConditionalField = isInConditionalField;
                    contentControlService.AddAlbeRelCustomXml(document, albeRel);
                }
            }
            else
            {
                // Any type other than AlbeRels reaches here, and OnMoved only passes
                // LeapTableFields as the other type.
                var tableField = contentControlService.GetTableField(document, id);
                if (tableField != null && tableField.IsInConditionalField != isInConditionalField)
                {
                    tableField.IsInConditionalField = isInConditionalField;
                    contentControlService.AddLeapTableFieldCustomXml(document, tableField);
                }
            }
        }
    }
}
