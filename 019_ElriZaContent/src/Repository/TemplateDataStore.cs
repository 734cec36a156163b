/*
 * Reads and writes a template definition kept as custom XML inside a Word document, alongside a
 * TalveRexumentData record holding the template id and region. Each method opens a new
 * WordDocumentDataStore over the document and finds the template XML by the namespace in
 * XmlConverterFactory.LeapTemplateDataConfig. Reading either evaluates an XPath over that XML or
 * parses it into a LeapTemplate. Saving writes the serialized template first and then updates the
 * record.
 */
using ElriZa.Content.Evaluator;
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Templates.AppData;
using Microsoft.Office.Interop.Word;
using System.Linq;
using System;
using System.Xml.Linq;

namespace ElriZa.Content.Repository
{
    public class TemplateDataStore : ITemplateDataStore
    {
        public string GetTemplateRawValue(IWordDocumentProvider wordDocumentProvider, string xpath)
        {
            // Stays empty when the document holds no template XML, in which case no XPath is
            // evaluated.
            var value = string.Empty;
            var datastore = new WordDocumentDataStore(wordDocumentProvider.WordDocument);
            var existingxml = datastore.Get(XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace);
            if (existingxml != null)
            {
                var templateDataEvaluator = new TemplateDataEvaluator();
                var xml = existingxml.ToString();
                value = templateDataEvaluator.EvaluateXpath(xml,xpath);
            }
            return value;
        }

        public LeapTemplate GetTemplate(IWordDocumentProvider wordDocumentProvider)
        {
            return GetTemplate(wordDocumentProvider.WordDocument);
        }

        public LeapTemplate GetTemplate(Document wordDocument)
        {
            // Stays null when there is no template XML, or when the record's TemplateId is null,
            // empty or whitespace.
            LeapTemplate leapTemplate = null;
            var datastore = new WordDocumentDataStore(wordDocument);
            var existingxml = datastore.Get(XmlConverterFactory.LeapTemplateDataConfig.XmlNameSpace);
            if (existingxml != null)
            {
                // Template XML without its matching TalveRexumentData part is treated as an
                // inconsistent document and throws, unlike a document with no template XML at all.
                var docData = GetTalveRexumentData(datastore);
                if (docData != null)
                {
                    if (!string.IsNullOrWhiteSpace(docData.TemplateId))
                    {
                        // Id and region are trimmed before parsing, so surrounding whitespace
                        // stored in the record does not reach the parser.
                        var templateId = docData.TemplateId.Trim();
                        var region = docData.Region.Trim();
                        var parser = new TemplateParser();
                        leapTemplate = parser.Parse(templateId, region, existingxml);
                    }
                }
                else
                {
                    throw new ApplicationException("TalveRexumentData customxml not found");
                }
            }
            return leapTemplate;
        }

        public void Save(IWordDocumentProvider wordDocumentProvider, LeapTemplate template)
        {
            // Validation runs before anything is written, so a table with zero columns leaves the
            // document unchanged; only the first such table is named in the message.
            var emptyColumns =
                template.Tables.FirstOrDefault(a => a.ColumnNames.Count() ==0);
            if (emptyColumns != null)
            {
                throw new ApplicationException("Please define columns for the Table " + emptyColumns.Name + ".");
            }

            var serializer = new TemplateSerializer();
            var xml = TemplateSerializer.ConvertToXml(template).ToString(SaveOptions.DisableFormatting);
            var datastore = new WordDocumentDataStore(wordDocumentProvider.WordDocument);
            datastore.Save(XmlConverterFactory.LeapTemplateDataConfig, xml, false, null);
            // The record's TemplateId is set to the template's Name, which is the id GetTemplate
            // later trims and passes to the parser.
            UpdateTalveRexumentData(datastore, template.Name);
        }

        private TalveRexumentData GetTalveRexumentData(WordDocumentDataStore datastore)
        {
            // Reads the single TalveRexumentData entity from the same data store through its
            // registered XML converter.
            var repo = new EntityRepository<TalveRexumentData, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), datastore);
            var item = repo.GetSingleEntity();
            return item;
        }

        private void UpdateTalveRexumentData(WordDocumentDataStore datastore, string templatename)
        {
            var repo = new EntityRepository<TalveRexumentData, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), datastore);
            // Assumes a TalveRexumentData entry already exists; the result is used without a null
            // check.
            var item = repo.GetSingleEntity();
            item.TemplateId = templatename;
            // Writes the changed record back through the same repository and data store it was
            // read from.
            repo.Save(item);
        }
    }
}
