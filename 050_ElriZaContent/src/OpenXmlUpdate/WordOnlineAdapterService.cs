using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Office2013.Word;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Newtonsoft.Json.Linq;

namespace ElriZa.Content.OpenXmlUpdate
{
    
    /// <summary>
    /// Converts templates between the bound plain-text form and the unbound rich-text form used in
    /// the browser editor; the two public methods are meant to be run as a pair, removing and then
    /// restoring the same structures.
    /// </summary>
    public class WordOnlineAdapterService
    {

        /// <summary>
        /// OpenXml Word Online has 2 different design for content control and bindings. 
        /// To be able to work with both version in LEAP all content control and bindings need to be converted in a browser specific way.
        /// This function will convert the content controls and remove bindings and custom xml parts.
        /// Also it will convert the content controls belonging ton a table rows to a richtext otherwise we cannot add more rows to the table. 
        /// Result is that the document can be opened with both Word Online browsers. 
        /// Idea is to transform and save to database / network a version, and be able to work with the same document from word online.
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        public WordprocessingDocument RemoveBindingAndConvertToRichText(WordprocessingDocument doc)
        {
            var customXmlParts = doc.MainDocumentPart.CustomXmlParts; //Do not remove we need this to avoid a framework issue with GetContentControls

            // Repeated sections are unwrapped before bindings are stripped, so the per-cell
            // controls moved into cells are still found by GetContentControls and lose their
            // bindings too.
            RemoveRepeatedSections(doc);

            List<SdtElement> elements = doc.GetContentControls();
            foreach (SdtElement contentControl in elements)
            {
                RemoveBinding(contentControl);
                MakeItRichText(contentControl);

            }
            return doc;
        }

        /// <summary>
        /// AddBinding needs to be called before ApiUpdateTagsAndCustomXmlFromJsonData to be able to update the XPath in the custom binding xml.
        /// New add binding function will add binding and also resolve issues when contentcontrol is converted for use in browser word online. 
        /// We need to add the removed items.
        /// 
        /// Richtext -> Text
        /// Add custom xml part.
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        public WordprocessingDocument AddBindingAndConvertToPlainText(WordprocessingDocument doc)
        {
            List<SdtElement> elements = doc.GetContentControls();
            foreach (SdtElement contentControl in elements)
            {
                AddBinding(doc, contentControl);
                MakeItPlainText(contentControl);
            }

            AddRepeatedSections(doc);

            return doc;
        }

        /// <summary>
        ///Richtext conversion to content control.
        ///Remove SdtContentText to enable richtext and multiline in the content control.
        /// </summary>
        /// <param name="ctrl"></param>
        /// <returns></returns>
        private void MakeItRichText(SdtElement ctrl)
        {
            SdtContentText chilTextProperty = ctrl.SdtProperties.Elements<SdtContentText>().FirstOrDefault();
            if (chilTextProperty != null) 
                ctrl.SdtProperties.RemoveChild<SdtContentText>(chilTextProperty);
        }

        /// <summary>
        /// Remove repeated sections. First switch cells and content controls in every row of the repeated section.
        /// Then move the rows out in front of the repeated section content control and remove the content control.
        /// </summary>
        /// <param name="doc"></param>
        private void RemoveRepeatedSections(WordprocessingDocument doc)
        {
            // The list is materialised first because each iteration removes the wrapping content
            // control, which would otherwise disturb a live descendant enumeration.
            List<SdtRepeatedSection> repSections = doc.MainDocumentPart.Document.Body.Descendants<SdtRepeatedSection>().ToList();

            foreach (SdtRepeatedSection repSection in repSections)
            {
                // Assumes the repeated section property sits in SdtProperties directly under the
                // wrapping content control, so the grandparent is the control that holds the table
                // rows.
                var contentControl = repSection.Parent.Parent; 
                var rows = contentControl.Descendants<TableRow>();
                foreach (var row in rows)
                {
                    SwitchPlaceTableCellAndContentControl(row);
                }

                // Rows are taken one at a time from the front and inserted before the control, so
                // their original order is kept; the loop ends once the control holds no rows and
                // can be dropped.
                while (contentControl.Descendants<TableRow>().Count() > 0)
                {
                    var row = contentControl.Descendants<TableRow>().First();
                    row.Remove();
                    contentControl.InsertBeforeSelf(row);
                }

                contentControl.Remove();
            }
        }

        /// <summary>
        /// Look for tables in body and check if the table should be repeated by a tag fieldname.
        /// </summary>
        /// <param name="doc"></param>
        private void AddRepeatedSections(WordprocessingDocument doc)
        {
            var elements = doc.MainDocumentPart.Document.Body.Descendants<Table>().ToList();
            foreach (Table tbl in elements)
            {
                JObject tagObject;
                bool hasHeader;
                // Only tables with a control tagged LEAPTableField are wrapped; other tables are
                // left unchanged.
                bool t = HasLeapTableFields(tbl, out tagObject, out hasHeader);
                if (!t)
                    continue;

                // Must run before jsPath and xPath are read, so the section binds to the shortened
                // item path and not to the single field.
                ModifyTagForRepeatedSection(tagObject);  // fieldname has to be removed otherwise the data will be fetched again. 
                var dataSource = GetPropertyFromTag(tagObject, "jsPath");
                var controlsAndContent = CreateRepeatedSectionItem(tbl, hasHeader);
                var xpath = GetPropertyFromTag(tagObject, "xPath");

                DocumentFormat.OpenXml.Office2013.Word.DataBinding dataBinding = new DocumentFormat.OpenXml.Office2013.Word.DataBinding();
                dataBinding.PrefixMappings = "xmlns:ns0='http://LEAPWordTableFields.com'";
                dataBinding.XPath = xpath;
                // Returns an empty id when no custom part declares the table namespace, and the
                // binding is still written with that value.
                dataBinding.StoreItemId = GetStoreItemIdForCustomPart(doc, "http://LEAPWordTableFields.com");

                var sdtProperties = new SdtProperties(
                        new SdtAlias() { Val = dataSource },                             
                        new Tag() { Val = tagObject.ToString() },
                        new SdtRepeatedSection(),                        
                        dataBinding);

                SdtBlock sdtBlock = new SdtBlock(sdtProperties,    
                        new SdtContentBlock(controlsAndContent)
                        );

                // The new repeated section block is appended at the end of the table after its
                // data rows have been moved into it.
                tbl.Append(sdtBlock);

            }
        }

        /// <summary>
        /// Create a list of content controls an their unique conetnt to be inserted to the table later. 
        /// </summary>
        /// <param name="tbl"></param>
        /// <param name="hasHeader"></param>
        /// <returns></returns>
        private List<SdtBlock> CreateRepeatedSectionItem(Table tbl, bool hasHeader)
        {
            List<SdtBlock> controlsAndContent = new List<SdtBlock>();
            // Only direct child rows are collected, so rows of nested tables are not wrapped.
            List<TableRow> rows = tbl.Elements<TableRow>().ToList();

            for (int i = 0; i < rows.Count(); i++)
            {
                // When hasHeader is true the first row stays in the table as a plain header row
                // and is not repeated.
                if (hasHeader && i == 0) // Skip header
                {
                    continue;
                }
                var content = CreateRepeatedSectionItem(rows[i]);
                controlsAndContent.Add(content);
            }
            return controlsAndContent;
        }

        /// <summary>
        /// Create yet another content control with content and a repeat section item.
        /// </summary>
        /// <param name="row"></param>
        /// <returns></returns>
        private SdtBlock CreateRepeatedSectionItem(TableRow row)
        {
            // The row has to be detached before it is passed to the constructor, which appends it;
            // an element that still has a parent cannot be appended to a second one.
            row.Remove(); // Has to be removed because SdtContentBlock use constructor and append.

            var sdtProperties = new SdtProperties(new SdtRepeatedSectionItem());
            var sdtContentBlock = new SdtContentBlock(row);

            SdtBlock sdtBlock = new SdtBlock(sdtProperties, sdtContentBlock);
            // Runs after the row has been placed inside the item, so the cell and control swap
            // happens inside the new structure.
            SwitchBackTableCellAndContentControl(row);

            return sdtBlock;
        }

        /// <summary>
        /// Remove the fieldname and shorten the xpath in the tag for the specific LEAP Content Control. Needed because we copy, modify and replace an existing content control.
        /// </summary>
        /// <param name="tag"></param>
        private void ModifyTagForRepeatedSection(JObject tag)
        {
            // Removing fieldName keeps the section from fetching the field's data a second time as
            // a single value.
            var fieldTypeToken = tag.Remove("fieldName");

            var xpathToken = tag.Property("xPath");
            if (xpathToken != null)
            {
                string xpath = xpathToken.Value.ToString();
                int x = xpath.IndexOf("Item");
                // Cuts the path right after the first "Item", so the section binds to the
                // repeating element and not to a child attribute. For "/ns0:Rows/ns0:Item/@Name"
                // the result is "/ns0:Rows/ns0:Item". If "Item" is missing, IndexOf gives -1 and
                // Substring keeps the first 3 characters.
                xpath = xpath.Substring(0, x+4); // remove the attribute part in the xpath, the repeated section need to handle only the parent.
                tag.Property("xPath").Value = xpath;
            }
        }

        /// <summary>
        /// Return true if there is a table with a content control of the type LEAPTableField.
        /// </summary>
        /// <param name="tbl"></param>
        /// <returns></returns>
        private bool HasLeapTableFields(Table tbl, out JObject tagObject, out bool hasHeader)
        {
            tagObject = null;
            hasHeader = false;

            var rows = tbl.Elements<TableRow>().ToList();
            for (int i = 0; i < rows.Count(); i++)
            {
                var ctrls = rows[i].Descendants<SdtElement>();
                foreach (var ctrl in ctrls)
                {
                    var tagObj = GetTagObject(ctrl);
                    if (tagObj == null)
                        continue;

                    var type = GetPropertyFromTag(tagObj, "type");
                    if (type == "LEAPTableField")
                    {
                        tagObject = tagObj;
                        // The first matching row decides the result: a match in row 0 means no
                        // header, and a match in any later row means row 0 is treated as a header.
                        hasHeader = i > 0; // Index greater than 0 is the header. Header could be cloned and the tagname could be the same - LEAPTableField.
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Move the table cell out of the content control and place the content control inside the cell.
        /// The cell content after the cell properties is moved into the content control.
        /// </summary>
        /// <param name="row"></param>
        private void SwitchPlaceTableCellAndContentControl(TableRow row)
        {
            // Handles only controls that are direct children of the row and wrap a cell. Each cell
            // must contain a TableCell that has TableCellProperties and an SdtContentCell, or
            // First() and the property access throw.
            var cells = row.Elements<SdtElement>().ToList();

            foreach (var cell in cells)
            {
                var repeatTableCell = cell.Descendants<TableCell>().First();

                List<OpenXmlElement> adds = new List<OpenXmlElement>();
                // Everything after the cell properties is the cell's content; it is moved into the
                // control so the properties stay on the cell that now becomes the outer element.
                foreach (var item in repeatTableCell.TableCellProperties.ElementsAfter().ToList())
                {
                    item.Remove();
                    adds.Add(item);
                }
                repeatTableCell.Remove();
                // The cell is placed next to the control before the control is moved inside it, so
                // it stays in the same position in the row.
                cell.InsertAfterSelf(repeatTableCell);

                cell.Elements<SdtContentCell>().First().Append(adds);

                cell.Remove();
                repeatTableCell.Append(cell);
            }
        }

        /// <summary>
        /// Place content control back as parent to the table cell and content control alias
        /// </summary>
        /// <param name="row"></param>
        private void SwitchBackTableCellAndContentControl(TableRow row)
        {
            // Reverses SwitchPlaceTableCellAndContentControl: every cell must contain a content
            // control with an SdtContentCell, or First() throws.
            var cells = row.Elements<TableCell>().ToList();

            foreach (var cell in cells)
            {
                var sdtElement = cell.Descendants<SdtElement>().First();
                List<OpenXmlElement> adds = new List<OpenXmlElement>();
                var sdtContentcell = sdtElement.Elements<SdtContentCell>().First();
                foreach (var item in sdtContentcell.Elements().ToList())
                {
                    item.Remove();
                    adds.Add(item);
                }
                sdtElement.Remove();
                cell.InsertBeforeSelf(sdtElement);
                    
                cell.Remove();
                // After the loop the cell holds only its properties, so the content that was moved
                // out is appended back after them.
                cell.Append(adds);
                sdtContentcell.Append(cell);
            }
        }


        /// <summary>
        /// Because of two diffrent DataBinding transformation on content controls and shared by word online this function removes.
        /// </summary>
        /// <param name="ctrl"></param>
        /// <returns></returns>
        private void RemoveBinding(SdtElement ctrl)
        {
            // Only the Wordprocessing DataBinding is removed; any Office2013 binding on the
            // control stays.
            DocumentFormat.OpenXml.Wordprocessing.DataBinding chilBindingProperty = ctrl.SdtProperties.Elements<DocumentFormat.OpenXml.Wordprocessing.DataBinding>().FirstOrDefault();
            if (chilBindingProperty != null)
                ctrl.SdtProperties.RemoveChild<DocumentFormat.OpenXml.Wordprocessing.DataBinding>(chilBindingProperty);
        }

        /// <summary>
        /// Plain text conversion to content control richtext to login and designs where we store richtext content control to database.
        /// Table field can not be plain text.
        /// 
        /// The tag has informatio of type that is used to determine.  fieldtype property has informatino that we use do determine how to display content control.
        /// 
        /// </summary>
        /// <param name="ctrl"></param>
        /// <returns></returns>
        private void MakeItPlainText(SdtElement ctrl)
        {
            string LEAPType = GetPropertyFromTag(ctrl, "type");
            // Only LEAP field types get SdtContentText back. Other controls keep whatever text
            // setting they already have, and an existing one is not duplicated.
            if (LEAPType == "AlbeRel" || LEAPType == "LEAPTableField")  // It is debatable if we can use plaintext on content controls resulting in table fields. Deep inspection of word doc is not enough.
            {
                SdtContentText chilTextProperty = ctrl.SdtProperties.Elements<SdtContentText>().FirstOrDefault();
                if (chilTextProperty == null)
                {
                    chilTextProperty = new SdtContentText() { MultiLine = DocumentFormat.OpenXml.OnOffValue.FromBoolean(true) };
                    ctrl.SdtProperties.AppendChild<SdtContentText>(chilTextProperty);  // Not sure SdTPropertyText is relevant for plain text.
                }
            }
        }

        /// <summary>
        /// The tag has informatio of type that is used to determine.  Name property has the original xpath to our custom part. 
        /// Content control binding is added back.
        /// Every document that is a re-import has to reconnect to the right custom binding xml.
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="ctrl"></param>
        /// <returns></returns>
        private void AddBinding(WordprocessingDocument doc, SdtElement ctrl)
        {
            JObject tagObject = GetTagObject(ctrl);
            if (tagObject != null)
            {
                string xpath = GetPropertyFromTag(tagObject, "xPath");
                string LEAPType = GetPropertyFromTag(tagObject, "type"); 
                // Controls without both xPath and type get no binding. Any type other than
                // AlbeRel binds to the table-fields part.
                if (!String.IsNullOrEmpty(xpath) && !String.IsNullOrEmpty(LEAPType))
                {
                    string storeitemId= string.Empty;
                    string prefixMapping = string.Empty;

                    if (LEAPType == "AlbeRel")
                    {
                        storeitemId = GetStoreItemIdForCustomPart(doc, "http://TalveRexumentFields.com");
                        prefixMapping = "xmlns:ns0='http://TalveRexumentFields.com'";
                    }
                    else
                    {
                        storeitemId = GetStoreItemIdForCustomPart(doc, "http://LEAPWordTableFields.com");
                        prefixMapping = "xmlns:ns0='http://LEAPWordTableFields.com'";
                    }


                    DocumentFormat.OpenXml.Wordprocessing.DataBinding dataBinding = new DocumentFormat.OpenXml.Wordprocessing.DataBinding
                    {
                        XPath = xpath,
                        PrefixMappings = prefixMapping,
                        StoreItemId = storeitemId
                    };
                    ctrl.SdtProperties.AppendChild<DocumentFormat.OpenXml.Wordprocessing.DataBinding>(dataBinding);
                }
            }
        }

        /// <summary>
        /// Get the storeItemId from the xmldatastore to be able to assign the right databinding to a contentcontrol.
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="ns"></param>
        /// <returns></returns>
        private string GetStoreItemIdForCustomPart(WordprocessingDocument doc, string ns)
        {
           CustomXmlPart customPart = FindCustompartXml(doc, ns);
            if (customPart != null)
            {
                // Assumes every custom part has a properties part with a DataStoreItem, or the
                // property access throws.
                return customPart.CustomXmlPropertiesPart.DataStoreItem.ItemId;
            }
            return string.Empty;
        }

        /// <summary>
        /// Helper function to find the CustomXmlPart whose schema references contain a specific namespace
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="ns"></param>
        /// <returns></returns>
        private CustomXmlPart FindCustompartXml(WordprocessingDocument doc, string ns)
        {
            var referencedparts = doc.MainDocumentPart.CustomXmlParts;

            foreach (CustomXmlPart part in referencedparts)
            {
                var schemarefs = part.CustomXmlPropertiesPart.DataStoreItem.SchemaReferences;
                // Matches on a substring of the raw schema reference XML, and the first part that
                // contains the namespace wins.
                if (schemarefs.Where(a => a.OuterXml.Contains(ns)).FirstOrDefault() != null)
                {
                    return part;
                }
            }
            return null;
        }

        /// <summary>
        /// Helper function to get value from a Tag.
        /// </summary>
        /// <param name="ctrl"></param>
        /// <param name="propertyName"></param>
        /// <returns></returns>
        private string GetPropertyFromTag(SdtElement ctrl, string propertyName)
        {
            JObject tag = GetTagObject(ctrl);
            if (tag != null)
            {
                var property = tag.GetValue(propertyName);
                if (property != null)
                    return property.ToString();
            }
            return string.Empty;
        }

        /// <summary>
        /// Helper function to get value from a Tag.
        /// </summary>
        /// <param name="tag"></param>
        /// <param name="propertyName"></param>
        /// <returns></returns>
        private string GetPropertyFromTag(JObject tag, string propertyName)
        {
            var property = tag.GetValue(propertyName);
            if (property != null)
                return property.ToString();
            return string.Empty;
        }


        /// <summary>
        /// Helper function to get tag object from a content control.
        /// </summary>
        /// <param name="ctrl"></param>
        /// <returns></returns>
        private JObject GetTagObject(SdtElement ctrl)
        {
            Tag tag = ctrl.SdtProperties.Elements<Tag>().FirstOrDefault();
            // Tag values must be valid JSON; JObject.Parse throws on any other tag text and stops
            // the whole conversion.
            if (tag != null)
                return JObject.Parse(tag.Val);
            return null;
        }
    }
}
