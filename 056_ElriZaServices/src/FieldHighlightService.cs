/*
 * Shades ElriZa fields in a Word document with a grey highlight, or clears it, and keeps the
 * stored field data in step by swapping empty values between a zero-width space and ten spaces.
 * The all-fields path first pads the AlbeRel and LeapTableField custom XML parts, then colours
 * each qualifying content control and each bookmark field listed in the bookmark XML, then
 * rewrites the Base64 OpenXML held by conditional fields. Clearing colours first and strips the
 * padding afterwards. The single-field overloads colour one control and, for AlbeRel and table
 * fields, save the padded value through a repository built over the document.
 */
using ElriZa.Content;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.BookmarkField;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ElriZa.Utilities.Extensions;
using Microsoft.Office.Interop.Word;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public class FieldHighlightService : IFieldHighlightService
    {
        /// <summary>
        /// ZWSP in a RawValue marks a field with no value; FILLER (ten spaces) is written into the
        /// matching Value, and the remove path only reverts a Value that still equals FILLER
        /// exactly, so any other text there is kept.
        /// </summary>
        private const string ZWSP = "\u200B";
        private const string FILLER = "          ";

        /// <summary>
        /// Both colours are currently the same grey; GetHighLightColor picks between them by field
        /// kind, and clearing always uses wdAuto instead.
        /// </summary>
        private const WdColorIndex DEFAULT_HIGHLIGHT_COLOR = WdColorIndex.wdGray25;
        private const WdColorIndex BOOKMARK_FIELD_HIGHLIGHT_COLOR = WdColorIndex.wdGray25;

        private readonly ILogger _logger;

        public FieldHighlightService()
        {
            _logger = LoggerFactory.Create<FieldHighlightService>();
        }

        /// <summary>
        /// Padding is written before the content controls are coloured; conditional fields are
        /// handled last, in their own store.
        /// </summary>
        public void HighlightAllFields(IWordDocumentProvider documentProvider)
        {
            AddRemoveHighlightsOnAllFields(documentProvider, true);
            HighlightConditionalFields(documentProvider, true);
        }

        /// <summary>
        /// Same steps with applyHighlight false: colour is reset to wdAuto, the padding is taken
        /// out of the XML parts and conditional field content is unhighlighted.
        /// </summary>
        public void UnhighlightAllFields(IWordDocumentProvider documentProvider)
        {
            AddRemoveHighlightsOnAllFields(documentProvider, false);
            HighlightConditionalFields(documentProvider, false);
        }

        /// <summary>
        /// Colours one AlbeRel control and, when its raw value is ZWSP, saves FILLER as its Value.
        /// </summary>
        public void HighlightField(IWordDocumentProvider documentProvider, ContentControl cc, AlbeRel field)
        {
            AddRemoveHighlightOnAAlbeRel(documentProvider, cc, field, true);
        }

        /// <summary>
        /// Colours one table-field control and pads its empty cells, then saves the table field.
        /// </summary>
        public void HighlightField(IWordDocumentProvider documentProvider, ContentControl cc, LeapTableField tableField)
        {
            AddRemoveHighlightOnATableField(documentProvider, cc, tableField, true);
        }

        /// <summary>
        /// Bookmark content controls only get colour; no XML is changed for them.
        /// </summary>
        public void HighlightField(ContentControl cc)
        {
            AddRemoveHighlightOnABookmarkField(cc, true);
        }

        /// <summary>
        /// Each direct child of the root is one field; a child whose RawValue attribute is ZWSP
        /// gets its text replaced by FILLER, e.g. RawValue ZWSP with text ZWSP becomes ten spaces,
        /// while a child with any other raw value is left untouched.
        /// </summary>
        public string AddFillerInAlbeRels(string xml)
        {
            // PreserveWhitespace and DisableFormatting on output keep the ten-space filler and the
            // existing text intact; default loading and formatting could trim or re-indent it.
            var xdoc = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            Parallel.ForEach(
              xdoc.Elements(),
              field =>
              {
                  if (field.Attribute("RawValue").Value == ZWSP)
                  {
                      field.Value = FILLER;
                  }
              });

            return xdoc.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// Each field holds a RawValue and a Value child, each with row elements whose children are
        /// columns; rows are paired by position and columns by local name.
        /// </summary>
        public string AddFillerInTableFields(string xml)
        {
            var xdoc = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            foreach (var field in xdoc.Elements())
            {
                var rawValueRows = field.Elements("RawValue").Elements();
                var valuerows = field.Elements("Value").Elements();

                // For example, if the second RawValue row has a Name column equal to ZWSP, the
                // Name column of the second Value row is set to FILLER.
                for (int rowIndex = 0; rowIndex < rawValueRows.Count(); rowIndex++)
                {
                    var rawValueRow = rawValueRows.ElementAt(rowIndex);
                    ApplyFillerToRow(valuerows, rawValueRow, rowIndex);
                }
            }

            return xdoc.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// Each custom XML part is looked up by its namespace; an empty string from GetCustomXml
        /// means the part is absent and that kind is skipped, otherwise the padded XML is saved
        /// back under the same config.
        /// </summary>
        public void AddFiller(IWordDocumentProvider documentProvider)
        {
            var fileProvider = new WordDocumentDataStore(documentProvider.WordDocument);
            string albeRelsXML = GetCustomXml(fileProvider, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);
            if (!string.IsNullOrEmpty(albeRelsXML))
            {
                albeRelsXML = AddFillerInAlbeRels(albeRelsXML);
                fileProvider.Save(XmlConverterFactory.AlbeRelsConfig, albeRelsXML);
            }

            string leapTableFieldsXML = GetCustomXml(fileProvider, XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace);
            if (!string.IsNullOrEmpty(leapTableFieldsXML))
            {
                leapTableFieldsXML = AddFillerInTableFields(leapTableFieldsXML);
                fileProvider.Save(XmlConverterFactory.LeapTableFieldsConfig, leapTableFieldsXML);
            }
        }

        /// <summary>
        /// Mirrors AddFiller with the revert helpers, which only restore values still equal to
        /// FILLER.
        /// </summary>
        public void RemoveFiller(IWordDocumentProvider documentProvider)
        {
            var fileProvider = new WordDocumentDataStore(documentProvider.WordDocument);
            string albeRelsXML = GetCustomXml(fileProvider, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);
            if (!string.IsNullOrEmpty(albeRelsXML))
            {
                albeRelsXML = RemoveFillerInAlbeRels(albeRelsXML);
                fileProvider.Save(XmlConverterFactory.AlbeRelsConfig, albeRelsXML);
            }

            string leapTableFieldsXML = GetCustomXml(fileProvider, XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace);
            if (!string.IsNullOrEmpty(leapTableFieldsXML))
            {
                leapTableFieldsXML = RemoveFillerInTableFields(leapTableFieldsXML);
                fileProvider.Save(XmlConverterFactory.LeapTableFieldsConfig, leapTableFieldsXML);
            }
        }

        /// <summary>
        /// Bookmark path, using the same bookmark colour as the bookmark content-control overload.
        /// </summary>
        public void SetFieldHighLight(Bookmark bookmark, bool applyHighlight)
        {
            AddRemoveHighlightOnABookmarkField(bookmark, applyHighlight);
        }

        // Privates

        private string RemoveFillerInAlbeRels(string xml)
        {
            // A field is reverted only when its RawValue attribute is ZWSP and its text is still
            // exactly FILLER; the null-conditional lets children without a RawValue attribute pass
            // unchanged.
            var xdoc = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            foreach (var field in xdoc.Elements())
            {
                if (field.Attribute("RawValue")?.Value == ZWSP && field.Value == FILLER)
                {
                    field.Value = ZWSP;
                }
            }

            return xdoc.ToString(SaveOptions.DisableFormatting);
        }

        private string RemoveFillerInTableFields(string xml)
        {
            // Row pairing works as in AddFillerInTableFields.
            var xdoc = XElement.Parse(xml, LoadOptions.PreserveWhitespace);

            foreach (var field in xdoc.Elements())
            {
                var rawValueRows = field.Elements("RawValue").Elements();
                var valuerows = field.Elements("Value").Elements();

                for (int rowIndex = 0; rowIndex < rawValueRows.Count(); rowIndex++)
                {
                    var rawValueRow = rawValueRows.ElementAt(rowIndex);
                    RemoveFillerOnRow(valuerows, rawValueRow, rowIndex);
                }
            }

            return xdoc.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// For each ZWSP column in the raw row, the same-named column of the Value row at rowIndex
        /// is set back to ZWSP, but only if it still holds FILLER.
        /// </summary>
        private void RemoveFillerOnRow(System.Collections.Generic.IEnumerable<XElement> valueRows, XElement rawValueRow, int rowIndex)
        {
            foreach (var element in rawValueRow.Elements())
            {
                if (element.Value == ZWSP)
                {
                    var column = element.Name.LocalName;
                    var valueRow = valueRows.ElementAt(rowIndex);
                    if (valueRow.Element(column).Value == FILLER)
                    {
                        valueRow.Element(column).Value = ZWSP;
                    }
                }
            }
        }

        /// <summary>
        /// Unlike the remove path, the Value cell is overwritten whatever it currently holds.
        /// </summary>
        private void ApplyFillerToRow(System.Collections.Generic.IEnumerable<XElement> valueRows, XElement rawValueRow, int rowIndex)
        {
            foreach (var element in rawValueRow.Elements())
            {
                if (element.Value == ZWSP)
                {
                    var column = element.Name.LocalName;
                    valueRows.ElementAt(rowIndex).Element(column).Value = FILLER;
                }
            }
        }

        /// <summary>
        /// Applying pads the XML before colouring; removing colours first and strips the padding
        /// last.
        /// </summary>
        private void AddRemoveHighlightsOnAllFields(IWordDocumentProvider documentProvider,bool applyHighlight)
        {
            if (applyHighlight)
            {
                AddFiller(documentProvider);
                SetContentControlsHighlightColorIndex(documentProvider, applyHighlight);
                SetBookmarksHighlightColorIndex(documentProvider, applyHighlight);
            }
            else
            {
                SetContentControlsHighlightColorIndex(documentProvider, applyHighlight);
                SetBookmarksHighlightColorIndex(documentProvider, applyHighlight);
                RemoveFiller(documentProvider);
            }
        }

        /// <summary>
        /// Colours only ElriZa and bookmark content controls, skipping repeating sections so that
        /// a whole repeated block is not shaded.
        /// </summary>
        private void SetContentControlsHighlightColorIndex(IWordDocumentProvider documentProvider, bool applyHighlight)
        {
            // Each content control in the document is handled independently; bookmark-tagged
            // controls get the bookmark colour, other ElriZa controls the default one.
            Parallel.ForEach(ContentControlUtils.GetAllContentControls(documentProvider.WordDocument), cc =>
                {
                    bool isLeapBookmarkContentControl = IsLeapBookmarkContentControl(cc);

                    if ((isLeapBookmarkContentControl || ContentControlUtils.IsLeapContentControl(cc)) && cc.Type != WdContentControlType.wdContentControlRepeatingSection)
                    {
                        var color = GetHighLightColor(applyHighlight, isLeapBookmarkContentControl);
                        SetHighlightColorIndex(cc, color);
                    }
                });
        }

        /// <summary>
        /// Bookmark fields come from the bookmark XML; each one's Id is resolved to a Word
        /// bookmark, and a missing bookmark is skipped.
        /// </summary>
        private void SetBookmarksHighlightColorIndex(IWordDocumentProvider documentProvider, bool applyHighlight)
        {
            var customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
            var wordDocument = documentProvider.WordDocument;

            if (customXmlService.HasBookmarkFields(wordDocument))
            {
                var bookmarkFieldXMLService = ServiceLocator.Resolve<IBookmarkFieldXMLService>();
                var bookmarkFields = bookmarkFieldXMLService.GetExistingBookmarkFieldsFromXML(wordDocument);

                if (bookmarkFields != null && bookmarkFields.Count > 0)
                {
                    foreach (var bookmarkField in bookmarkFields)
                    {
                        Bookmarks bookmarks = wordDocument.Bookmarks;
                        Range bookmarkRange = null;
                        Bookmark bookMark = null;

                        try
                        {
                            // An exception for one bookmark is logged and the loop moves on to the
                            // next field.
                            bookMark = BookmarkFieldUtil.GetBookmark(bookmarks, bookmarkField.Id);
                            if (bookMark != null)
                            {
                                AddRemoveHighlightOnABookmarkField(bookMark, applyHighlight);
                            }
                        }
                        catch (Exception err)
                        {
                            _logger.Error(err);
                        }
                        finally
                        {
                            // The Bookmarks collection is fetched anew for each field, so it is
                            // released in every iteration together with that field's bookmark.
                            if (bookMark != null)
                            {
                                ComObjects.Release(bookMark);
                            }

                            if (bookmarks != null)
                            {
                                ComObjects.Release(bookmarks);
                            }

                            if (bookmarkRange != null)
                            {
                                ComObjects.Release(bookmarkRange);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A locked control is unlocked for the colour change and locked again afterwards; any
        /// exception is logged at debug level and not rethrown.
        /// </summary>
        private void SetHighlightColorIndex(ContentControl ctrl, WdColorIndex highlightColor)
        {
            try
            {
                var isControlLocked = ctrl.LockContents;
                if (isControlLocked)
                {
                    ctrl.LockContents = false;
                }

                if (ctrl.Type == WdContentControlType.wdContentControlCheckBox || ctrl.Type == WdContentControlType.wdContentControlPicture)
                {
                    // increased range on bit 1 pixel each side as highlight color was not updating
                    Range newRange = ctrl.Range.Duplicate;
                    // Range positions count characters, so a checkbox spanning 120 to 121 is
                    // shaded from 119 to 122.
                    newRange.Start = newRange.Start - 1;
                    newRange.End = newRange.End + 1;
                    newRange.HighlightColorIndex = highlightColor;
                }
                else
                {
                    ctrl.Range.HighlightColorIndex = highlightColor;
                }

                if (isControlLocked)
                {
                    ctrl.LockContents = true;
                }
            }
            catch (Exception err)
            {
                _logger.Debug(err);
            }
        }

        private bool IsLeapBookmarkContentControl(ContentControl cc)
        {
            // A substring match: any tag containing the bookmark-fields element name counts.
            return cc.Tag != null && cc.Tag.Contains(XmlConverterFactory.LeapBookmarkFieldsConfig.ElementName);
        }

        private void HighlightConditionalFields(IWordDocumentProvider documentProvider, bool applyHighlight)
        {
            // The service reads and saves conditional fields through a data store over the current
            // Word document.
            var conditionalFieldService = new LeapConditionalFieldService(
                            new EntityRepository<LeapConditionalField, WordDocumentDataStore>(
                                XmlConverterFactory.GetXmlConverter<LeapConditionalField>(),
                                new WordDocumentDataStore(documentProvider.WordDocument)));

            var conditionalFields = conditionalFieldService.getConditionalFields();

            Parallel.ForEach(conditionalFields, conditionalField =>
            {
                // DefaultValue and each conditional value hold Base64 OpenXML; each is decoded,
                // highlighted or unhighlighted by OpenXmlFieldsHighlighter, and re-encoded. An
                // empty DefaultValue is skipped.
                if (!string.IsNullOrEmpty(conditionalField.DefaultValue))
                {
                    var defaultValue = applyHighlight ? OpenXmlFieldsHighlighter.HighlightFields(conditionalField.DefaultValue.Base64Decode()) : OpenXmlFieldsHighlighter.UnhighlightFields(conditionalField.DefaultValue.Base64Decode());
                    conditionalField.DefaultValue = defaultValue.Base64Encode();
                }

                foreach (var conditionalValue in conditionalField.ConditionalValues)
                {
                    var value = applyHighlight ? OpenXmlFieldsHighlighter.HighlightFields(conditionalValue.Value.Base64Decode()) : OpenXmlFieldsHighlighter.UnhighlightFields(conditionalValue.Value.Base64Decode());
                    conditionalValue.Value = value.Base64Encode();
                }
            });

            Parallel.ForEach(conditionalFields, conditionalField =>
            {
                if (!string.IsNullOrEmpty(conditionalField.DefaultValue))
                {
                    var defaultValue = applyHighlight ? OpenXmlFieldsHighlighter.HighlightFields(conditionalField.DefaultValue.Base64Decode()) : OpenXmlFieldsHighlighter.UnhighlightFields(conditionalField.DefaultValue.Base64Decode());
                    conditionalField.DefaultValue = defaultValue.Base64Encode();
                }

                foreach (var conditionalValue in conditionalField.ConditionalValues)
                {
                    var value = applyHighlight ? OpenXmlFieldsHighlighter.HighlightFields(conditionalValue.Value.Base64Decode()) : OpenXmlFieldsHighlighter.UnhighlightFields(conditionalValue.Value.Base64Decode());
                    conditionalValue.Value = value.Base64Encode();
                }
            });

            // All conditional fields are written back in one Save call after the loops finish.
            conditionalFieldService.Save(conditionalFields);
        }

        private string GetCustomXml(WordDocumentDataStore datastore, string xmlNamespace)
        {
            // Returns an empty string when the data store has no part for the namespace, which the
            // callers treat as nothing to do.
            string xml = string.Empty;
            var xmlPart = (Microsoft.Office.Core.CustomXMLPart)datastore.GetCustomXmlPart(xmlNamespace);
            if (xmlPart != null)
            {
                xml = xmlPart.XML;
            }

            return xml;
        }

        private WdColorIndex GetHighLightColor(bool applyHighlight, bool isBookmarkField)
        {
            // For example, applyHighlight false returns wdAuto whatever the field kind; true
            // returns the grey for that kind.
            WdColorIndex highLightColor = isBookmarkField ? BOOKMARK_FIELD_HIGHLIGHT_COLOR : DEFAULT_HIGHLIGHT_COLOR;
            return applyHighlight ? highLightColor : WdColorIndex.wdAuto;
        }

        private void AddRemoveHighlightOnAAlbeRel(IWordDocumentProvider documentProvider, ContentControl cc, AlbeRel field, bool applyHighlight)
        {
            var highLight = GetHighLightColor(applyHighlight, false);

            // Repeating sections are skipped so a whole repeated block is not shaded, as in the
            // all-fields path.
            if (ContentControlUtils.IsLeapContentControl(cc) && cc.Type != WdContentControlType.wdContentControlRepeatingSection)
            {
                SetHighlightColorIndex(cc, highLight);

                // The field is saved only when its raw value is ZWSP; clearing restores ZWSP only
                // if Value still equals FILLER.
                if (field.RawValue == ZWSP)
                {
                    if (applyHighlight)
                    {
                        field.Value = FILLER;
                    }
                    else if (field.Value == FILLER)
                    {
                        field.Value = ZWSP;
                    }

                    GetAlbeRelService(documentProvider).AddOrUpdate(field);
                }
            }
        }

        private void AddRemoveHighlightOnATableField(IWordDocumentProvider documentProvider, ContentControl cc, LeapTableField tablefield, bool applyHighlight)
        {
            var highLight = GetHighLightColor(applyHighlight, false);

            if (ContentControlUtils.IsLeapContentControl(cc) && cc.Type != WdContentControlType.wdContentControlRepeatingSection)
            {
                SetHighlightColorIndex(cc, highLight);

                // Only the filler-applying direction exists here; the Value cells matching ZWSP cells
                // in RawValue are overwritten with FILLER, matched by row position.
                int rowIndex = 0;
                foreach (var rawValueRows in tablefield.RawValue)
                {
                    // Value rows are taken by the same position as the RawValue row being read.
                    var valueRow = tablefield.Value.ElementAt(rowIndex++);
                    // Need to remove keys one by one because using foreach and modifying the collection raises an exception
                    var keys = new System.Collections.Generic.List<string>();
                    foreach (var item in rawValueRows.FieldList)
                    {
                        if (item.Value == ZWSP)
                        {
                            keys.Add(item.Key);
                        }
                    }

                    foreach (var key in keys)
                    {
                        valueRow.FieldList[key] = FILLER;
                    }
                }
                // The table field is saved under its own Id whether or not any cell was padded.
                GetLeapTableFieldRepository(documentProvider).AddOrUpdate(tablefield, tablefield.Id);
            }
        }

        /// <summary>
        /// A new service and data store are built over the document on each call.
        /// </summary>
        private IAlbeRelService GetAlbeRelService(IWordDocumentProvider documentProvider)
        {
            return new AlbeRelService(
                            new EntityRepository<AlbeRel, WordDocumentDataStore>(
                                XmlConverterFactory.GetXmlConverter<AlbeRel>(),
                                new WordDocumentDataStore(documentProvider.WordDocument)));
        }

        private EntityRepository<LeapTableField, WordDocumentDataStore> GetLeapTableFieldRepository(IWordDocumentProvider documentProvider)
        {
            return new EntityRepository<LeapTableField, WordDocumentDataStore>(
                            XmlConverterFactory.GetXmlConverter<LeapTableField>(),
                            new WordDocumentDataStore(documentProvider.WordDocument));
        }

        /// <summary>
        /// Content-control overload for bookmark fields; the bookmark colour is used whether the
        /// field is being set or cleared.
        /// </summary>
        private void AddRemoveHighlightOnABookmarkField(ContentControl cc, bool applyHighlight)
        {
            var highLight = GetHighLightColor(applyHighlight, true);

            SetHighlightColorIndex(cc, highLight);
        }

        private void AddRemoveHighlightOnABookmarkField(Bookmark cc, bool applyHighlight)
        {
            var highLight = GetHighLightColor(applyHighlight, true);

            SetHighlightColorIndex(cc, highLight);
        }

        private void SetHighlightColorIndex(Bookmark bm, WdColorIndex highlightColor)
        {
            //range is duplicated to not create range object for every bookmark attribution
            Range r = bm.Range.Duplicate;
            // As with checkboxes, a bookmark spanning 200 to 210 is shaded from 199 to 211.
            r.Start = r.Start - 1;
            r.End = r.End + 1;
            r.HighlightColorIndex = highlightColor;
        }
    }
}
