/*
 * Implements the bookmark-field service that stores each field as a named Word bookmark and keeps
 * a matching record in the document's custom XML through IBookmarkFieldXMLService. InsertBookmark
 * checks the stored records and the current selection, writes a new XML record, and then wraps the
 * selected text in a bookmark whose name comes from the record's GUID Id.
 * UpdateBookmarkFieldsValues resolves each field's mapping path through CalcSharedService and
 * rewrites the bookmarked text. GetBookmarkFieldPayload reads the bookmarked text back and groups
 * it by FileOrder and TableId into a Pipe2LeapPayload. Every COM object taken from Word is passed
 * to ComObjects.Release in a finally block.
 */
using ElriZa.Content.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ValbeLio.Api.Model;
using Microsoft.Office.Interop.Word;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ElriZa.Services.Contracts;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Interfaces;
using DeprecatedContentControl = Microsoft.Office.Interop.Word.ContentControl;

namespace ElriZa.Services.BookmarkField
{
    public class AlbeRelBookmarkService : IAlbeRelBookmarkService
    {
        private readonly ILogger _logger;
        private readonly IFieldHighlightService _fieldHighlightService;
        private readonly IBookmarkFieldXMLService _bookmarkFieldXMLService;

        /// <summary>
        /// Identifies this implementation as the Bookmarks kind; the same enum value is stamped on
        /// every record that CreateLeapBookmarkField builds here.
        /// </summary>
        public LeapBookmarkServiceType ServiceType => LeapBookmarkServiceType.Bookmarks;


        public AlbeRelBookmarkService(
            IBookmarkFieldXMLService bookmarkFieldXMLService, IFieldHighlightService fieldHighlightService)
        {
            _logger = LoggerFactory.Create<AlbeRelBookmarkService>();
            _fieldHighlightService = fieldHighlightService;
            _bookmarkFieldXMLService = bookmarkFieldXMLService;

        }

        /// <summary>
        /// Builds the payload from the XML records and reads each value from the live bookmark
        /// text, not from the Content stored in the record.
        /// </summary>
        public Pipe2LeapPayload GetBookmarkFieldPayload(Document document, string matterId)
        {
            var retVal = new Pipe2LeapPayload();
            var leapBookmarkFields = _bookmarkFieldXMLService.GetExistingBookmarkFieldsFromXML(document);
            var tables = new List<Table>();
            Bookmarks bookmarks = document.Bookmarks;

            // Keeps only the first record for each FileOrder, TableId and Mapping triple. If two
            // records share a triple, only the first one's bookmark is read, so a missing bookmark
            // for that first record drops the triple even when the second record's bookmark
            // exists.
            var niceFields = leapBookmarkFields
                .GroupBy(b => new
                {
                    b.FileOrder,
                    b.TableId,
                    b.Mapping
                })
                .Select(group => group.First())
                .ToList();

            foreach (var leapBookmarkField in niceFields)
            {
                Range range = null;
                try
                {
                    Microsoft.Office.Interop.Word.Bookmark bookmark = null;

                    //find the bookmark by name
                    bookmark = ElriZa.Services.Utils.BookmarkFieldUtil.GetBookmark(bookmarks, leapBookmarkField.Id);

                    // A record whose bookmark is no longer in the document adds nothing, so the
                    // payload lists only fields that still exist.
                    if (bookmark != null)
                    {
                        range = bookmark.Range;

                        var table = new Table
                        {
                            FileOrder = leapBookmarkField.FileOrder,
                            TableId = leapBookmarkField.TableId,
                            Fields = new List<BookmarkField>()
                            {
                                new BookmarkField
                                {
                                    // FieldJsPath carries the record's Mapping, which is the same
                                    // path that UpdateBookmarkFieldsValues evaluates.
                                    FieldId = leapBookmarkField.FieldId,
                                    Value = FieldUtil.ReturnEmptyIfFiller(range.Text),
                                    SaveTo = leapBookmarkField.SaveTo,
                                    FieldJsPath = leapBookmarkField.Mapping
                                }
                            }
                        };

                        tables.Add(table);
                    }
                }
                catch (Exception ex)
                {
                    // A failure on one field is logged and the loop moves on, so one broken
                    // bookmark does not stop the rest of the payload.
                    _logger.Error(ex);
                }
                finally
                {
                    // The range is released on every pass, whether the bookmark was found or an
                    // exception was thrown.
                    if (range != null) ComObjects.Release(range);
                }
            }

            // Merges the single-field tables that share FileOrder and TableId. For example, fields
            // F1 and F2 both at FileOrder "1" and TableId "T" become one Table with Fields [F1,
            // F2], kept in document-record order.
            var groupedTables = tables.GroupBy(t => new { t.FileOrder, t.TableId }, (key, group) => new Table
            {
                TableId = key.TableId,
                FileOrder = key.FileOrder,
                Fields = group.SelectMany(g => g.Fields).ToList()
            })
            .ToList();

            var payloadRequest = new BookmarkFieldPayload()
            {
                MatterId = matterId,
                Tables = groupedTables
            };

            // The request is filled in last; Source and Action keep their defaults from
            // Pipe2LeapPayload.
            retVal.request = payloadRequest;
            return retVal;
        }



        /// <summary>
        /// Checks run in a fixed order: mixed-kind document, duplicate field, nested selection.
        /// Each throws before anything is written, so a rejected insert leaves the document
        /// unchanged.
        /// </summary>
        public void InsertBookmark(IWordDocumentProvider documentProvider, MatterFieldInfo fieldInfo)
        {
            Application wordApplication = null;
            Selection wordSelection = null;
            Range range = null;
            Bookmarks returnbookmarks = null;

            try
            {
                //check the document for existing bookmarks fields, using xml
                IList<LeapBookmarkField> leapBookmarkFields = _bookmarkFieldXMLService.GetExistingBookmarkFieldsFromXML(documentProvider.WordDocument);

                // Only the first stored record's kind is inspected, so a document is treated as
                // content-control based when that record is.
                if (leapBookmarkFields != null && leapBookmarkFields.Count > 0 &&
                leapBookmarkFields[0].BookmarkServiceType == LeapBookmarkServiceType.ContentControl)
                {
                    throw new Exception("This document contains legacy bookmark fields inserted as content controls which cannot be used in combination with bookmarks. Please remove these fields and save the document in order to insert new bookmark fields.");
                }

                // A duplicate means the same TableId, FieldId and FileOrder. The mapping path
                // plays no part here, unlike the content-control service, which keys on the path.
                var isLeapBookmarkPresent = leapBookmarkFields
                    .Where(f => f.TableId == fieldInfo.TableId && f.FieldId == fieldInfo.FieldId && f.FileOrder == fieldInfo.FileOrder)
                    .FirstOrDefault();

                if(isLeapBookmarkPresent != null)
                {
                    returnbookmarks = documentProvider.WordDocument.Bookmarks;
                    // An XML record alone does not block insertion; the call throws only when its
                    // Word bookmark still exists, so a field whose bookmark was deleted can be
                    // inserted again.
                    if (returnbookmarks != null && returnbookmarks.Exists(ElriZa.Services.Utils.BookmarkFieldUtil.GetBookmarkName(isLeapBookmarkPresent.Id)))
                    {
                        throw (new Exception("Bookmark Already Exists."));
                    }
                }

                //Get pointer to active siloc Word Window
                wordApplication = documentProvider.WordDocument.Application;

                //Get the current selection
                wordSelection = wordApplication.Selection;

                //Get range, current selection
                range = wordSelection.Range;

                //check to make sure we are not going to nest bookmarks - nested bookmarks are not currently supported in NordeDor
                if (leapBookmarkFields != null && leapBookmarkFields.Count > 0)
                {
                    // Only bookmark names derived from stored record Ids are tested, so ordinary
                    // user bookmarks around the selection do not block insertion.
                    var bookmarkNames = leapBookmarkFields.Select(b => ElriZa.Services.Utils.BookmarkFieldUtil.GetBookmarkName(b.Id)).ToList();
                    if (IsInsideLeapBookmark(range, bookmarkNames))
                    {
                        throw (new Exception("Nested bookmarks are not supported"));
                    }

                }


                //Create leap bookmark field object
                var leapBookmarkField = CreateLeapBookmarkField(fieldInfo);

                //Create Leap Bookmark Object and Selected Text in Word
                _bookmarkFieldXMLService.AddBookmarkFieldCustomXml(documentProvider.WordDocument, leapBookmarkField);

                // The XML record is written before the Word bookmark, and both use
                // leapBookmarkField.Id, which is what later lets GetBookmark find the bookmark
                // from the record.
                CreateWordBookmarkField(documentProvider.WordDocument, range, leapBookmarkField.Id, fieldInfo.Value);

                // Activating the window and setting focus hands keyboard focus back to the
                // document after the insert.
                wordApplication.ActiveWindow.Activate();
                wordApplication.ActiveWindow.SetFocus();

            }
            finally
            {
                // References are released whether the insert succeeded or threw; returnbookmarks
                // is set only when a matching record was found.
                if (wordApplication != null) ComObjects.Release(wordApplication);
                if (wordSelection != null) ComObjects.Release(wordSelection);
                if (range != null) ComObjects.Release(range);
                if (returnbookmarks != null) ComObjects.Release(returnbookmarks);
            }
        }

        /// <summary>
        /// Each field is handled on its own. A failed lookup or evaluation is logged, and the
        /// remaining fields are still updated.
        /// </summary>
        public void UpdateBookmarkFieldsValues(ITalveRexumentInfo talveRexumentInfo, IList<LeapBookmarkField> bookmarkFields)
        {
            var document = talveRexumentInfo.WordDocument;
            foreach (var leapBookmarkField in bookmarkFields)
            {
                // The Bookmarks collection is fetched anew on each pass because the finally block
                // releases it at the end of that pass.
                Bookmarks bookmarks = document.Bookmarks;
                Range range = null;
                Microsoft.Office.Interop.Word.Bookmark bookmark = null;
                try
                {
                    string jsPath = leapBookmarkField.Mapping;
                    IContext sessionContext = talveRexumentInfo.GetSessionContext();
                    bool usePersonInstance = UsePersonInstance(sessionContext, leapBookmarkField);
                    // Blocks on the asynchronous lookup with .Result, so this runs synchronously
                    // on the calling thread.
                    var returnValue = CalcSharedService.GetJSValue(jsPath, sessionContext, usePersonInstance, talveRexumentInfo.Token, talveRexumentInfo.UseRenraRiaServices).Result;

                    //find the bookmark by name
                    bookmark = ElriZa.Services.Utils.BookmarkFieldUtil.GetBookmark(bookmarks, leapBookmarkField.Id);

                    if (bookmark != null)
                    {
                        //get the range with the bookmark in it
                        range = bookmark.Range;
                        // An empty result is written as a single space, so the bookmark still has
                        // text to span, as in CreateWordBookmarkField.
                        range.Text = string.IsNullOrEmpty(returnValue) ? " " : returnValue;
                        // Replacing the whole text of a bookmark's range removes that bookmark in
                        // Word, so it is added again under the same name over the new text;
                        // without this, later updates and payload reads would no longer find the
                        // field.
                        bookmarks.Add(ElriZa.Services.Utils.BookmarkFieldUtil.GetBookmarkName(leapBookmarkField.Id), range);
                    }
                }
                catch (Exception ex)
                {
                    // Failures from the lookup or from Word are logged rather than rethrown.
                    _logger.Error(ex);
                }
                finally
                {
                    if (bookmark != null)
                        ComObjects.Release(bookmark);
                    if (bookmarks != null)
                        ComObjects.Release(bookmarks);
                    if (range != null)
                        ComObjects.Release(range);
                }
            }
        }

        /// <summary>
        /// Splits DefaultFileId on ';' into a table id and a file id. For example, "5;abc" returns
        /// true for a field with TableId "5" and FileOrder "abc", and false for TableId "5" with
        /// FileOrder "xyz".
        /// </summary>
        private bool UsePersonInstance(IContext sessionContext, LeapBookmarkField field)
        {
            if (!string.IsNullOrWhiteSpace(sessionContext.DefaultFileId))
            {
                var arr = sessionContext.DefaultFileId.Split(';');
                string tableId = arr[0];
                string currentFileId = arr[1];
                // TableId "-3" or "2" returns true whatever the file id is, but only when
                // DefaultFileId is not blank; a blank DefaultFileId returns false for every field.
                return field.TableId.Equals("-3") || field.TableId.Equals("2") || (field.TableId == tableId && field.FileOrder == currentFileId);
            }

            return false;
        }

        private LeapBookmarkField CreateLeapBookmarkField(MatterFieldInfo fieldInfo)
        {
            // A field tied to a matter card must also carry a CardId; otherwise the insert stops
            // here, before any XML or bookmark is written.
            if (!string.IsNullOrWhiteSpace(fieldInfo.MatterCardId) && string.IsNullOrWhiteSpace(fieldInfo.CardId))
            {
                throw new Exception("Unable to create bookmark Field. Card is not attached.");
            }

            // The new GUID is the key shared by the XML record and the Word bookmark name, and
            // blank content is stored as a single space.
            var leapBookmarkField = new LeapBookmarkField
            {
                Id = Guid.NewGuid().ToString(),
                FieldId = fieldInfo.FieldId,
                Content = string.IsNullOrWhiteSpace(fieldInfo.Value) ? " " : fieldInfo.Value,
                Mapping = fieldInfo.JsPath,
                FileOrder = fieldInfo.FileOrder,
                TableId = fieldInfo.TableId,
                MatterCardId = fieldInfo.MatterCardId,
                CardId = fieldInfo.CardId,
                BookmarkServiceType = LeapBookmarkServiceType.Bookmarks,
                SaveTo = fieldInfo.SaveTo,
                Description = fieldInfo.Description,
                Name = fieldInfo.Name
            };

            return leapBookmarkField;

        }

        /// <summary>
        /// Replaces the selected text with the value, bookmarks it, applies highlighting, and
        /// leaves the cursor at the start of the inserted text.
        /// </summary>
        private Microsoft.Office.Interop.Word.Bookmark CreateWordBookmarkField(Document wordDocument, Range range, String bookmarkId, String value)
        {
            Microsoft.Office.Interop.Word.Bookmark wordBookmark = null;
            Bookmarks wordbookmarks = null;

            try
            {
                //Set the Text of the Bookmark, required to do it this way due to a known issue:
                //(http://word.mvps.org/faqs/macrosvba/InsertBookMarkProblem.htm) if the marker is empty
                range.Text = string.IsNullOrEmpty(value) ? " " : value;

                // The range is selected before the bookmark is added and then replaced by a
                // collapsed selection, so the cursor ends at the start of the inserted text.
                range.Select();

                //Create Word Bookmark object
                wordbookmarks = wordDocument.Bookmarks;

                // Adding over the range bookmarks the full replacement text, because setting
                // range.Text made the range cover the inserted text.
                wordBookmark = wordbookmarks.Add(ElriZa.Services.Utils.BookmarkFieldUtil.GetBookmarkName(bookmarkId), range);

                HighlightField(wordBookmark);

                // A duplicate with Start and End both set to the field's start gives an empty
                // range; selecting it places the caret before the field instead of leaving the
                // field selected.
                Range andThenCollapse = range.Duplicate;
                andThenCollapse.Start = range.Start;
                andThenCollapse.End = range.Start;
                andThenCollapse.Select();
            }
            finally
            {
                if (wordBookmark != null) ComObjects.Release(wordBookmark);
                if (wordbookmarks != null) ComObjects.Release(wordbookmarks);
            }
            return wordBookmark;
        }

        /// <summary>
        /// Returns false when the range has no bookmarks; otherwise it returns true on the first
        /// known name that Word reports for the range.
        /// </summary>
        private bool IsInsideLeapBookmark(Range range, List<string> bookmarkNames)
        {
            var retVal = false;
            if (range.Bookmarks != null && range.Bookmarks.Count > 0)
            {
                foreach (var bookMarkName in bookmarkNames)
                {
                    retVal = range.Bookmarks.Exists(bookMarkName);
                    if (retVal)
                    {
                        break;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// The Word settings are resolved through ServiceLocator on each call, and the shading flag
        /// is passed on so the highlight service can apply or skip shading.
        /// </summary>
        private void HighlightField(Microsoft.Office.Interop.Word.Bookmark bookMark)
        {
            var settings = ElriZa.Services.DI.ServiceLocator.Resolve<IAutomationSettingsService>().GetWordSettings();
            _fieldHighlightService.SetFieldHighLight(bookMark, settings.ShadeContentControlFields);
        }
    }

    /// <summary>
    /// The envelope sent from here carries Source "automation" and Action "setBookMarkFields"
    /// unless the caller changes them.
    /// </summary>
    public class Pipe2LeapPayload
    {
        public BookmarkFieldPayload request { get; set; }
        public string Source { get; set; } = "automation";
        public string Action { get; set; } = "setBookMarkFields";
    }

    public class BookmarkFieldPayload
    {
        public string MatterId { get; set; }
        public List<Table> Tables { get; set; }
    }

    public class Table
    {
        public string TableId { get; set; }
        public string FileOrder { get; set; }
        /// <summary>
        /// Fields starts as an empty list, so a Table built without an initializer can take Add
        /// calls straight away.
        /// </summary>
        public List<ElriZa.Services.BookmarkField.BookmarkField> Fields { get; set; } = new List<BookmarkField>();

    }

    public class BookmarkField
    {
        public string FieldId { get; set; }
        public string FieldJsPath { get; set; }
        public string Value { get; set; }
        public string SaveTo { get; set; }
    }
}
