/*
 * Implements the same bookmark-field contract with Word plain-text content controls in place of
 * bookmarks, alongside the custom XML records kept by IBookmarkFieldXMLService. Each control is
 * found through a tag that GetBookmarkFieldTag builds by serializing a BookmarkFieldTag from the
 * field's mapping path, so insert, update and payload reads all locate a field by its path.
 * InsertBookmark refuses selections that already contain a control or paths that already have one,
 * writes the XML record, and then adds a text control at the selection. UpdateBookmarkFieldsValues
 * evaluates each path through CalcSharedService and writes the result into the control.
 * GetBookmarkFieldPayload reads the control text back into the shared Pipe2LeapPayload shape.
 */
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.ContentControls;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ValbeLio.Api.Model;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using DeprecatedContentControl = Microsoft.Office.Interop.Word.ContentControl;


namespace ElriZa.Services.BookmarkField
{
    public class AlbeRelBoomarkContentControlService : IAlbeRelBookmarkService
    {
        private readonly ILogger _logger;
        private readonly IBookmarkFieldXMLService _bookmarkFieldXMLService;
        private readonly IFieldHighlightService _fieldHighlightService;


        /// <summary>
        /// Marks this implementation as the ContentControl kind, which is the value that the
        /// bookmark service refuses to mix with.
        /// </summary>
        public LeapBookmarkServiceType ServiceType => LeapBookmarkServiceType.ContentControl;

        public AlbeRelBoomarkContentControlService(IBookmarkFieldXMLService bookmarkFieldXMLService, IFieldHighlightService fieldHighlightService)
        {
            _logger = LoggerFactory.Create<AlbeRelBoomarkContentControlService>();
            _bookmarkFieldXMLService = bookmarkFieldXMLService;
            _fieldHighlightService = fieldHighlightService;
        }

        /// <summary>
        /// Unlike the bookmark service, uniqueness is per mapping path: a second field with the
        /// same JsPath is rejected even when its FieldId or TableId differs.
        /// </summary>
        public void InsertBookmark(IWordDocumentProvider documentProvider, MatterFieldInfo fieldInfo)
        {
            DeprecatedContentControl contentControl = null;
            Application wordApplication = null;
            Selection wordSelection = null;
            Range range = null;
            Bookmarks returnbookmarks = null;
            DeprecatedContentControl returnbookmarksDeprContCtrl = null;

            try
            {
                //check the document for existing bookmarks fields, using xml
                _bookmarkFieldXMLService.GetExistingBookmarkFieldsFromXML(documentProvider.WordDocument);

                //Get pointer to active siloc Word Window
                wordApplication = documentProvider.WordDocument.Application;

                //Get the current selection
                wordSelection = wordApplication.Selection;

                //Get range, current selection
                range = wordSelection.Range;

                //check to make sure we are not going to nest bookmarks - nested bookmarks are not currently supported in NordeDor
                if (range.ContentControls.Count > 0)
                {
                    // Any content control inside the selection blocks insertion, whether or not it
                    // belongs to a stored field.
                    throw (new Exception("Nested bookmarks are not supported"));
                }

                // check if bookmark exists for the path
                contentControl = GetContentControlByTag(documentProvider.WordDocument, fieldInfo.JsPath);
                // A control already tagged for this path means the field is present, so nothing is
                // written.
                if (contentControl != null)
                {
                    throw (new Exception("Bookmark Already Exists."));
                }

                //Create leap bookmark field object
                var leapBookmarkField = CreateLeapBookmarkField(fieldInfo);

                //Create Leap Bookmark XML in Word Document
                _bookmarkFieldXMLService.AddBookmarkFieldCustomXml(documentProvider.WordDocument, leapBookmarkField);

                //insert bookmark  and create word field
                CreateBookmarkField(documentProvider.WordDocument, range, GetBookmarkFieldTag(fieldInfo.JsPath), leapBookmarkField.Content, fieldInfo.JsPath);

            }
            finally
            {
                // Each COM reference obtained in the try block is released whether the insert
                // succeeded or threw.
                if (wordApplication != null) ComObjects.Release(wordApplication);

                if (wordSelection != null) ComObjects.Release(wordSelection);

                if (range != null) ComObjects.Release(range);

                if (returnbookmarks != null) ComObjects.Release(returnbookmarks);

                if (contentControl != null) ComObjects.Release(contentControl);

                if (returnbookmarksDeprContCtrl != null) ComObjects.Release(returnbookmarksDeprContCtrl);
            }
        }

        /// <summary>
        /// Shading is applied only when the Word settings ask for it; otherwise the control is left
        /// as Word created it.
        /// </summary>
        private void HighlightField(DeprecatedContentControl cc)
        {
            var settings = ServiceLocator.Resolve<IAutomationSettingsService>().GetWordSettings();
            if (settings.ShadeContentControlFields)
            {
                _fieldHighlightService.HighlightField(cc);
            }
        }


        /// <summary>
        /// The returned value overwrites field.Content on the caller's record as well as the
        /// control text. Empty results are written as they are, with no single-space substitution
        /// as in the bookmark service.
        /// </summary>
        public void UpdateBookmarkFieldsValues(ITalveRexumentInfo talveRexumentInfo, IList<LeapBookmarkField> bookmarkFields)
        {
            foreach (var field in bookmarkFields)
            {
                Range range = null;
                DeprecatedContentControl contentControl = null;
                try
                {
                    string jsPath = field.Mapping;
                    IContext sessionContext = talveRexumentInfo.GetSessionContext();
                    bool usePersonInstance = UsePersonInstance(sessionContext, field);
                    // Blocks on the asynchronous lookup with .Result before touching the document.
                    var returnValue = CalcSharedService.GetJSValue(jsPath, sessionContext, usePersonInstance, talveRexumentInfo.Token, talveRexumentInfo.UseRenraRiaServices).Result;
                    // The control is found by the field's Mapping, so two records with the same
                    // path update the same control.
                    contentControl = GetContentControlByTag(talveRexumentInfo.WordDocument, field.Mapping);

                    if (contentControl != null)
                    {
                        //insert the field into Word
                        field.Content = returnValue;
                        // The placeholder is set to the same text, so the control shows the value
                        // even when its contents are cleared.
                        contentControl.SetPlaceholderText(null, null, field.Content);
                        contentControl.Range.Text = field.Content;
                    }
                }
                catch (Exception ex)
                {
                    // A failure on one field is logged, and the loop goes on with the next.
                    _logger.Error(ex);
                }
                finally
                {
                    if (range != null) ComObjects.Release(range);
                }
            }
        }


        /// <summary>
        /// Applies the same DefaultFileId rule as the bookmark service: "5;abc" matches TableId "5"
        /// with FileOrder "abc", and TableIds "-3" and "2" always match when DefaultFileId is set.
        /// </summary>
        private bool UsePersonInstance(IContext sessionContext, LeapBookmarkField field)
        {
            if (!string.IsNullOrWhiteSpace(sessionContext.DefaultFileId))
            {
                var arr = sessionContext.DefaultFileId.Split(';');
                string tableId = arr[0];
                string currentFileId = arr[1];
                return field.TableId.Equals("-3") || field.TableId.Equals("2") || (field.TableId == tableId && field.FileOrder == currentFileId);
            }

            return false;
        }

        /// <summary>
        /// Returns the first control carrying the serialized tag whose Tag also contains the path,
        /// or null when none does.
        /// </summary>
        private DeprecatedContentControl GetContentControlByTag(Document wordDocument, string jsPath)
        {
            var bookmarkFieldTag = GetBookmarkFieldTag(jsPath);
            // Word returns only the controls whose Tag equals this serialized string, so tag
            // creation in CreateBookmarkField and this lookup must keep using GetBookmarkFieldTag
            // in step.
            Microsoft.Office.Interop.Word.ContentControls contentControls = wordDocument.SelectContentControlsByTag(bookmarkFieldTag);
            try
            {
                foreach (DeprecatedContentControl contentControl in contentControls)
                {
                    // Checks the raw path inside the serialized tag as a second filter on the
                    // controls Word returned.
                    if (contentControl.Tag.Contains(jsPath)) return contentControl;
                }
            }
            finally
            {
                if (contentControls != null)
                    ComObjects.Release(contentControls);
            }
            return null;
        }

        private LeapBookmarkField CreateLeapBookmarkField(MatterFieldInfo fieldInfo)
        {
            // Content falls back to FieldUtil.ReturnFillerOnEmpty for blank values; Description
            // and Name are not copied here, unlike the bookmark version.
            var leapBookmarkField = new LeapBookmarkField
            {
                Id = Guid.NewGuid().ToString(),
                FieldId = fieldInfo.FieldId,
                Content = FieldUtil.ReturnFillerOnEmpty(fieldInfo.Value),
                Mapping = fieldInfo.JsPath,
                FileOrder = fieldInfo.FileOrder,
                TableId = fieldInfo.TableId,
                MatterCardId = fieldInfo.MatterCardId,
                CardId = fieldInfo.CardId,
                BookmarkServiceType = LeapBookmarkServiceType.ContentControl,
                SaveTo = fieldInfo.SaveTo
            };

            return leapBookmarkField;
        }

        /// <summary>
        /// The bookmarkId argument receives the serialized tag, not a GUID, and is stored as the
        /// control's Tag after the text is set.
        /// </summary>
        private DeprecatedContentControl CreateBookmarkField(Document wordDocument, Range range, string bookmarkId, string value, string jsPath)
        {
            DeprecatedContentControl contentControl = null;
            try
            {
                // A paragraph is inserted before the range, and then the range is selected so the
                // new control is placed at the selection.
                range.InsertParagraphBefore();
                range.Select();
                Microsoft.Office.Interop.Word.ContentControls contentControls = wordDocument.ContentControls;

                // Add is called without a range, so Word places the control at the current
                // selection set just above.
                contentControl = contentControls.Add(WdContentControlType.wdContentControlText);
                contentControl.Title = jsPath;
                contentControl.LockContentControl = false;
                contentControl.LockContents = false;
                contentControl.MultiLine = true;

                // Placeholder and contents both receive the value, matching the pair of writes in
                // UpdateBookmarkFieldsValues.
                contentControl.SetPlaceholderText(null, null, value);
                contentControl.Range.Text = value;
                contentControl.Tag = bookmarkId;

                HighlightField(contentControl);

            }
            finally
            {
                if (contentControl != null) ComObjects.Release(contentControl);
            }
            return contentControl;
        }

        /// <summary>
        /// Mirrors the bookmark version: records are deduplicated, each one's control text is read,
        /// and the results are merged per FileOrder and TableId.
        /// </summary>
        public Pipe2LeapPayload GetBookmarkFieldPayload(Document document, string matterId)
        {
            var returnValue = new Pipe2LeapPayload();

            //get bookmarkfields, form the document
            IList<LeapBookmarkField> leapBookmarkFields = _bookmarkFieldXMLService.GetExistingBookmarkFieldsFromXML(document);

            // Create a list of all the bookmarks
            var tables = new List<Table>();

            // Keeps the first record per FileOrder, TableId and Mapping; since controls are found
            // by Mapping alone, records that differ only in table or file order still read the
            // same control.
            var niceFields = leapBookmarkFields
                .GroupBy(b => new { b.FileOrder, b.TableId, b.Mapping })
                .Select(group => group.First())
                .ToList();

            DeprecatedContentControl contentControl = null;

            foreach (var field in niceFields)
            {
                Range range = null;
                try
                {
                    // A record with no matching control adds nothing to the payload.
                    contentControl = GetContentControlByTag(document, field.Mapping);
                    if (contentControl != null)
                    {
                        range = contentControl.Range;
                        var bookmarkField = new Table()
                        {
                            FileOrder = field.FileOrder,
                            TableId = field.TableId,
                            Fields = new List<BookmarkField>()
                            {
                                new BookmarkField
                                {
                                    FieldId = field.FieldId,
                                    //currently the leap app doesn't reconsile correctly if we return a 'real' empty string, so 'ein-spatium' is sent down, so it can be recycled to a real empty string in leap.
                                    Value = FieldUtil.ReturnEmptyIfFiller(range.Text),
                                    SaveTo = field.SaveTo,
                                    FieldJsPath = field.Mapping
                                }
                            }
                        };

                        tables.Add(bookmarkField);
                    }
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }
                finally
                {
                    if (range != null) ComObjects.Release(range);
                }
            }

            // For example, two fields at FileOrder "1" and TableId "T" end up as one Table holding
            // both fields.
            var groupedTables = tables.GroupBy(t => new { t.FileOrder, t.TableId }, (key, group) => new Table
            {
                TableId = key.TableId,
                FileOrder = key.FileOrder,
                Fields = group.SelectMany(g => g.Fields).ToList()
            })
            .ToList();
            var bookmarkFieldPayload = new BookmarkFieldPayload()
            {
                MatterId = matterId,
                Tables = groupedTables
            };

            returnValue.request = bookmarkFieldPayload;
            return returnValue;
        }

        /// <summary>
        /// Serializes a BookmarkFieldTag whose Id is the path. Changing this format would stop the
        /// lookup from finding controls already saved in documents.
        /// </summary>
        private string GetBookmarkFieldTag(string jsPath)
        {
            var bookmarkFieldTag = new BookmarkFieldTag
            {
                Id = jsPath,
            };
            return JsonConvert.SerializeObject(bookmarkFieldTag);
        }
    }
}
