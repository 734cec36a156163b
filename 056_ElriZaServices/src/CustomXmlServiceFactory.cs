/*
 * Builds the services for four content entity types. Each method creates an EntityRepository for
 * its entity type, using the XML converter that XmlConverterFactory returns for that type and the
 * caller's data store, then wraps the repository in the matching service. Every call creates a new
 * repository and a new service, and only the data store passed in is shared between them.
 */
using ElriZa.Content;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;

namespace ElriZa.Services
{
    public class CustomXmlServiceFactory
    {
        public static LeapAskService CreateLeapAskService(IDataStore datastore)
        {
            var repository = new EntityRepository<LeapAsk, IDataStore>(XmlConverterFactory.GetXmlConverter<LeapAsk>(), datastore);
            return new LeapAskService(repository);
        }
        public static LeapFunctionService CreateLeapFunctionService(IDataStore datastore)
        {
            var repository = new EntityRepository<LeapFunction, IDataStore>(XmlConverterFactory.GetXmlConverter<LeapFunction>(), datastore);
            return new LeapFunctionService(repository);
        }
        public static LeapConditionalFieldService CreateLeapConditionalFieldService(IDataStore datastore)
        {
            var repository = new EntityRepository<LeapConditionalField, IDataStore>(XmlConverterFactory.GetXmlConverter<LeapConditionalField>(), datastore);
            return new LeapConditionalFieldService(repository);
        }
        public static LeapBookmarkFieldsService CreateBookmarkFieldService(IDataStore datastore)
        {
            var repository = new EntityRepository<LeapBookmarkField, IDataStore>(XmlConverterFactory.GetXmlConverter<LeapBookmarkField>(), datastore);
            return new LeapBookmarkFieldsService(repository);
        }       
    }
}
