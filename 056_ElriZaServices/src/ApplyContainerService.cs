using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Repository;
using ElriZa.Core.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.DI;

namespace ElriZa.Services
{
    /// <summary>
    /// Packs a Word document's bookmarks, variables and custom XML into JSON so another template
    /// can be applied around the content.
    /// </summary>
    public class ApplyContainerService : IApplyContainerService
    {
        public const string BODY_BOOKMARK       = "Body";
        public const string LEAP_TABLE_STYLE    = "LEAPWordbill Table Style";

        private readonly ILogger _logger;
        /// <summary>
        /// Compared against lower-cased bookmark names, so these entries must stay lower case.
        /// </summary>
        private readonly List<string> EXCLUDED_BOOKMARKS = new List<string>() { "cc","enclosures" };

        public ApplyContainerService()
        {
            _logger = LoggerFactory.Create<ApplyContainerService>();
        }

        /// <summary>
        /// Puts the document's content into the container at its Body bookmark (at the end when
        /// it has none), then carries over the variables and LEAP custom XML; a word bill also
        /// brings its table style.
        /// </summary>
        public void ApplyContainer(Document document, Document container, bool isWordBill)
        {
            if (isWordBill)
                CopyZendaLiotyles(document, container);

            Range target;
            if (container.Bookmarks.Exists(BODY_BOOKMARK))
            {
                target = container.Bookmarks[BODY_BOOKMARK].Range;
            }
            else
            {
                target = container.Content;
                target.Collapse(WdCollapseDirection.wdCollapseEnd);
            }
            target.FormattedText = document.Content.FormattedText;

            foreach (Variable variable in document.Variables)
            {
                if (container.Variables.Cast<Variable>().Any(v => v.Name == variable.Name))
                    container.Variables[variable.Name].Value = variable.Value;
                else
                    container.Variables.Add(variable.Name, variable.Value);
            }

            ServiceLocator.Resolve<ILeapWordCustomPartService>().CombineWordCustomPart(document, container);
            ApplyContainerSaveLEAPTemplate(document);
        }

        /// <summary>
        /// Writes each saved bookmark content (WordOpenXML, keyed by bookmark name) back over the
        /// container's bookmark of that name; names the container lacks are skipped.
        /// </summary>
        public void ReplaceBookmarkContents(Document container, Dictionary<string, string> bookmarkContentsDictionary)
        {
            foreach (var bookmarkContent in bookmarkContentsDictionary)
            {
                if (EXCLUDED_BOOKMARKS.Contains(bookmarkContent.Key.ToLower()) || !container.Bookmarks.Exists(bookmarkContent.Key))
                    continue;

                var bookmark = container.Bookmarks[bookmarkContent.Key];
                var name = bookmark.Name;
                var range = bookmark.Range;
                range.InsertXML(bookmarkContent.Value);
                container.Bookmarks.Add(name, range);
            }
        }

        /// <summary>
        /// Returns a JSON object keyed by lower-cased bookmark name; names differing only by case
        /// keep the first bookmark seen, and bookmarks whose OOXML could not be read are left out.
        /// </summary>
        public string CreateApplyContainerBookmarkContentData(Document document)
        {
            var bookmarkContentData = new Dictionary<string, string>();

            foreach (Bookmark bookmark in document.Bookmarks)
            {
                var name = bookmark.Name.ToLower();
                // The ContainsKey check stops Dictionary.Add throwing on a second bookmark that
                // lowers to the same name.
                if (!EXCLUDED_BOOKMARKS.Contains(name) && !bookmarkContentData.ContainsKey(name))
                {
                    var bookmarkContent = GetBookmarkContentOoxml(document, bookmark);
                    if (bookmarkContent != null)
                        bookmarkContentData.Add(name, bookmarkContent);
                }
            }

            return JsonConvert.SerializeObject(bookmarkContentData);                               
        }

        /// <summary>
        /// Variables whose names start with "LEAP" are skipped; if none remain,
        /// NonTalveRexumentVariables is written as null rather than an empty object.
        /// </summary>
        public string CreateApplyContainerTempFile(Document document)
        {                        
            var wordDocInfo = new JObject();
                       
            JObject templateVariables = null;
            foreach (Variable variable in document.Variables)
            {
                // add non-leap variables
                if (!variable.Name.StartsWith("LEAP"))
                {
                    //create object in case there is a custom variable to add  
                    if (templateVariables == null)
                        templateVariables = new JObject();

                    templateVariables.Add(variable.Name, variable.Value);
                }
            }

            // insert JSONstring for non-leap xmls
            wordDocInfo.Add("NonTalveRexumentVariables", templateVariables);
            

            // insert the leap xml file
            var xmlTypes = new List<string>()
            {
                XmlConverterFactory.AlbeRelsConfig.XmlNameSpace,
                XmlConverterFactory.LeapTableFieldsConfig.XmlNameSpace,
                XmlConverterFactory.LeapConditionalFieldsConfig.XmlNameSpace,
                XmlConverterFactory.LeapAsksConfig.XmlNameSpace,
                XmlConverterFactory.LeapFunctionsConfig.XmlNameSpace,
                XmlConverterFactory.LeapSignatureConfig.XmlNameSpace,
                XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace,
                XmlConverterFactory.TalveRexumentDataConfig.XmlNameSpace
            };

            var dataStore = new WordDocumentDataStore(document);
            var xmls = dataStore.GetCustomXmls(xmlTypes, true);
            var customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
            // AttachWordApp is true when the document carries a template or asks in its custom
            // XML.
            var hasChanges = customXmlService.HasTemplate(dataStore) || customXmlService.HasLeapAsks(dataStore);

            wordDocInfo.Add("CustomXmlParts", JObject.FromObject(xmls));
            wordDocInfo.Add("AttachWordApp", hasChanges);

            return JsonConvert.SerializeObject(wordDocInfo);
        }

        /// <summary>
        /// Marks the Word template whose name matches the attached template, ignoring case, as
        /// saved; it always returns true.
        /// </summary>
        private bool ApplyContainerSaveLEAPTemplate(Document document)
        {
            string leapTemplateName = document.AttachedTemplate.Name;

            // iterate through all templates, search for leap template and
            // check if the template is saved
            foreach (Microsoft.Office.Interop.Word.Template currentTemplate in document.Application.Templates)
            {
                if (currentTemplate.Name.ToUpper() == leapTemplateName.ToUpper())
                {
                    currentTemplate.Saved = true;
                    break;
                }                   
            }
            return true;
        }
        
        /// <summary>
        /// Does nothing unless the source document has a table style with this exact local name;
        /// otherwise that style becomes the container's default table style.
        /// </summary>
        private void CopyZendaLiotyles(Document document, Document container)
        {
            // first search for the leap table style
            // if the style exists copy the user defined preference for default table style
            // as the default table style in the container
            Style zendaLiotyle = null;
            foreach (Style style in document.Styles)
            {                
                if (style.Type == WdStyleType.wdStyleTypeTable && style.NameLocal == LEAP_TABLE_STYLE)
                {
                    zendaLiotyle = style;
                    break;
                }                    
            }

            if (zendaLiotyle == null)
                return;

            if(!EnsureZendaLiotyleExists(container))
                return;

            // SetDefaultTableStyle takes its style by ref object, so the container's style name is
            // boxed into a local first.
            object zendaLiotyleInterigent = LEAP_TABLE_STYLE;
            container.SetDefaultTableStyle(ref zendaLiotyleInterigent, true);
        }

        /// <summary>
        /// Returns true at once if the style already exists; otherwise it adds it, based on "Table
        /// List 4" when present or else on the document's current default table style.
        /// </summary>
        private bool EnsureZendaLiotyleExists(Document document)
        {
            // first check to see if the leap style is there
            // if it's not found create a new style and base it on the default table style
            Style defaultTableStyle = null;
            foreach (Style style in document.Styles)
            {
                if (style.NameLocal == LEAP_TABLE_STYLE)
                {
                    return true;
                }
                if (style.NameLocal == "Table List 4")
                {
                    defaultTableStyle = style;
                }
            }

            object tableType = WdStyleType.wdStyleTypeTable;
            var zendaLiotyle = document.Styles.Add(LEAP_TABLE_STYLE, ref tableType);

            // if no default is found use the default word table style (dynamic)
            if (defaultTableStyle == null)
                defaultTableStyle = document.DefaultTableStyle;

            // object cannot be accessed as ref
            object defaultTableStyleInterigent = defaultTableStyle;
            zendaLiotyle.set_BaseStyle(ref defaultTableStyleInterigent);
            zendaLiotyle.Priority = 1;
            zendaLiotyle.UnhideWhenUsed = true;
            zendaLiotyle.Visibility = true;

            return true;
        }

        /// <summary>
        /// Returns the bookmark's range as WordOpenXML, or null if Word throws, in which case the
        /// error is logged with the bookmark name.
        /// </summary>
        private string GetBookmarkContentOoxml(Document document, Bookmark bm)
        {
            var lastParagraph = bm.Range.Paragraphs.Last;
            // Compared exactly with a lone paragraph mark, so a last paragraph holding only
            // whitespace is not treated as empty.
            var lastParagraphIsEmpty = lastParagraph.Range.Text == "\r"; //don't trim it

            string bookmarkContent = null;
            try
            {
                if (lastParagraphIsEmpty)
                {
                    // This changes the document itself: an extra paragraph is inserted and the
                    // bookmark is re-added over the widened range.
                    lastParagraph.Range.InsertParagraphAfter();

                    //grow the range to include the next paragraph (without this, the paragraph formatting is not included)
                    var range = bm.Range.Duplicate;
                    var nextParagraph = lastParagraph.Next();
                    if (nextParagraph != null)
                    {
                        // Without a following paragraph the range stays as the bookmark's own
                        // range.
                        range.End = nextParagraph.Range.End;
                    }

                    //add the bookmark back since we replaced the range
                    document.Bookmarks.Add(bm.Name, range);
                    bookmarkContent = range.WordOpenXML;
                }
                else
                {
                    bookmarkContent = bm.Range.WordOpenXML;
                }
            }
            catch (Exception ex)
            {
                _logger.AddMethodName("GetBookmarkContentOoxml").ForContext("bookmark", bm.Name).Error(ex);
            }

            return bookmarkContent;
        }
    }
}
