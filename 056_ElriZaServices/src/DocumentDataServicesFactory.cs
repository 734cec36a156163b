/*
 * Builds the ask and function services for one Word document. Each method wraps the given document
 * in a new WordDocumentDataStore, pairs it with the XML converter for its entity type in an
 * EntityRepository, and returns a service over that repository. Nothing is cached, so each call
 * creates a new store and repository.
 */
using ElriZa.Content;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public class DocumentDataServicesFactory : IDocumentDataServicesFactory
    {
        public ILeapAskService GetILeapAskServiceInstance(Document wordDocument)
        {
            var documentDataStore = new EntityRepository<LeapAsk, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapAsk>(), new WordDocumentDataStore(wordDocument));
            return new LeapAskService(documentDataStore);
        }
        public ILeapFunctionService GetILeapFunctionServiceInstance(Document wordDocument)
        {
            var documentDataStore = new EntityRepository<LeapFunction, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<LeapFunction>(), new WordDocumentDataStore(wordDocument));
            return new LeapFunctionService(documentDataStore);
        }
    }
}
