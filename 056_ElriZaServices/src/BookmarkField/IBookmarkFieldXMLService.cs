/*
 * Contract for storing a bookmark field as custom XML in a Word document and reading the stored
 * fields back.
 */
using System.Collections.Generic;
using ElriZa.Content.Models;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.BookmarkField
{
    public interface IBookmarkFieldXMLService
    {
        void AddBookmarkFieldCustomXml(Document wordDocument, LeapBookmarkField albeRel);
        IList<LeapBookmarkField> GetExistingBookmarkFieldsFromXML(Document document);
    }
}
