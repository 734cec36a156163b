/*
 * Looks up the Word bookmark tied to a matter field. The field records kept in the document's
 * custom XML are read through the injected XML service. The record whose table, field id and file
 * order match the field is picked, and the bookmark whose name is derived from that record's id is
 * returned if the document has it.
 */
using System.Linq;
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Utils;
using ElriZa.Content.Repository;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.BookmarkField
{
    public class BookmarkFieldSearchService : IBookmarkFieldSearchService
    {
        private readonly IBookmarkFieldXMLService _bookmarkFieldXMLService;

        public BookmarkFieldSearchService(IBookmarkFieldXMLService bookmarkFieldXMLService)
        {
            _bookmarkFieldXMLService = bookmarkFieldXMLService;
        }

        public Bookmark FindBookmarkInDocument(ITalveRexumentInfo documentInfo, MatterFieldInfo fieldInfo)
        {
            var allExistingLeapBookmarkFields = _bookmarkFieldXMLService.GetExistingBookmarkFieldsFromXML(documentInfo.WordDocument) ;

            // Documents whose first stored record has service type SVC2 are not searched at all;
            // the type of that first record stands for the whole list.
            if (allExistingLeapBookmarkFields != null && allExistingLeapBookmarkFields.Any() &&allExistingLeapBookmarkFields[0].BookmarkServiceType == LeapBookmarkServiceType.SVC2)
            {
                return null;
            }

            var field = allExistingLeapBookmarkFields.
                        Where(f => f.TableId == fieldInfo.TableId && f.FieldId == fieldInfo.FieldId && f.FileOrder == fieldInfo.FileOrder).FirstOrDefault();

            // Only the first matching record is used. Null results when no record matches or no
            // bookmark carries the name derived from its id.
            if (field is not null && documentInfo.WordDocument.Bookmarks is Bookmarks bookmarks && bookmarks.Exists(BookmarkFieldUtil.GetBookmarkName(field.Id)))
            {
                return BookmarkFieldUtil.GetBookmark(bookmarks, field.Id);
            }

            return null;
        }
    }
}
