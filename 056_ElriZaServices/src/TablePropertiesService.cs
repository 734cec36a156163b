/*
 * Reads and writes the NumRows and StartIndex settings of the repeating section at the current
 * Word selection. GetTableFieldProperties finds the section from a copy of the selection range,
 * looks up its config element by id in the document's data store and converts the two attributes
 * to numbers. SaveTableFieldProperties looks up the same element, sets or adds both attributes,
 * and writes the whole element back under the same id.
 */
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.ContentControls;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public class TablePropertiesService
    {
        public TableFieldPropertiesDTO GetTableFieldProperties(IWordDocumentProvider documentProvider)
        {
            // Duplicate gives the finder its own Range, so moving it while searching leaves the
            // user's selection where it was.
            var selectionRange = documentProvider.WordDocument.Application.Selection.Range.Duplicate;

            var tablefieldFinder = new RepeatingSectionFinder();
            var tablefieldResult = tablefieldFinder.Find(selectionRange);
            if (tablefieldResult.IsFound)
            {
                var dataStore = new WordDocumentDataStore(documentProvider.WordDocument);
                var attribs = dataStore.GetById(XmlConverterFactory.LeapTableFieldsConfig, tablefieldResult.Id);
                if (attribs != null)
                {
                    var numRows = attribs.Attribute("NumRows")?.Value;
                    var startIndex = attribs.Attribute("StartIndex")?.Value;

                    // Missing or empty attributes read as 0. A non-numeric value throws from
                    // int.Parse, and nothing here catches it.
                    return new TableFieldPropertiesDTO
                    {
                        Id = tablefieldResult.Id,
                        NumRows = string.IsNullOrEmpty(numRows) ? 0 : int.Parse(numRows),
                        StartIndex = string.IsNullOrEmpty(startIndex) ? 0 : int.Parse(startIndex)
                    };
                }
            }

            // Null means either no section at the selection or no stored config for it.
            return null;
        }

        public void SaveTableFieldProperties(IWordDocumentProvider documentProvider, TableFieldPropertiesDTO tablefieldProperties)
        {
            var dataStore = new WordDocumentDataStore(documentProvider.WordDocument);

            var element = dataStore.GetById(XmlConverterFactory.LeapTableFieldsConfig, tablefieldProperties.Id);
            // When no config element is stored for the id, nothing is written.
            if (element != null)
            {
                UpdateTableFieldProperty(element, "NumRows", tablefieldProperties.NumRows.ToString());
                UpdateTableFieldProperty(element, "StartIndex", tablefieldProperties.StartIndex.ToString());

                dataStore.AddOrUpdate(XmlConverterFactory.LeapTableFieldsConfig, tablefieldProperties.Id, element.ToString(SaveOptions.DisableFormatting));
            }
        }

        private void UpdateTableFieldProperty(XElement tablefieldElement, string attributeName, string value)
        {
            if (tablefieldElement.Attribute(attributeName) != null)
            {
                tablefieldElement.Attribute(attributeName).Value = value;
            }
            else
            {
                tablefieldElement.Add(new XAttribute(attributeName, value));
            }
        }
    }
}
