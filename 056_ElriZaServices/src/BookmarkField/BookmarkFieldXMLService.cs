/*
 * Reads and writes the bookmark field records held in a Word document's custom XML, each time
 * wrapping the document in a fresh WordDocumentDataStore.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;

namespace ElriZa.Services.BookmarkField
{
    public class BookmarkFieldXMLService : IBookmarkFieldXMLService
    {
        public IList<LeapBookmarkField> GetExistingBookmarkFieldsFromXML(Document document)
        {
            var customXmlService = CustomXmlServiceFactory.CreateBookmarkFieldService(new WordDocumentDataStore(document));
            return customXmlService.GetBookmarkFields();
        }

        public void AddBookmarkFieldCustomXml(Document wordDocument, LeapBookmarkField albeRel)
        {
            var bookmarkFieldRepository = new EntityRepository<LeapBookmarkField, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapBookmarkField>(), new WordDocumentDataStore(wordDocument));
            //If the id already exists delete the old entry and then rewrite them. because the ID's dont match.
            bookmarkFieldRepository.Remove(GetBookmarkFieldXMLId(albeRel));
            // Both the removal and the write use the same key, so at most one entry exists per
            // field, table and file order.
            bookmarkFieldRepository.AddOrUpdate(albeRel, GetBookmarkFieldXMLId(albeRel));
        }

        private string GetBookmarkFieldXMLId(LeapBookmarkField albeRel)
        {
            // Key order is field id, table id, then file order: FieldId 7, TableId 3, FileOrder 1
            // gives "7-3-1".
            return albeRel.FieldId + "-" + albeRel.TableId + "-" + albeRel.FileOrder;
        }
    }
}
