/*
 * Builds the preview text for a conditional field's condition from the Word document's stored
 * data. The constructor opens two repositories over the document, one for questions and one for
 * calculations. GetPreviewText picks a label by mapping type and looks up questions and
 * calculations by mapping key, and GetDisplayText formats label and description together.
 */
using System.Linq;

using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;

using Microsoft.Office.Interop.Word;
using System.Text;

namespace ElriZa.Robin.ConditionalFields
{
    public class ConditionalFieldPreviewService : IConditionalFieldPreviewService
    {
        private readonly EntityRepository<LeapAsk, WordDocumentDataStore> _questionsRepository;
        private readonly EntityRepository<LeapFunction, WordDocumentDataStore> _calcRepository;

        public ConditionalFieldPreviewService(Document wordDocument)
        {
            var converter = XmlConverterFactory.GetXmlConverter<LeapAsk>();
            _questionsRepository = new EntityRepository<LeapAsk, WordDocumentDataStore>(converter, new WordDocumentDataStore(wordDocument));
            var calcConverter = XmlConverterFactory.GetXmlConverter<LeapFunction>();
            _calcRepository = new EntityRepository<LeapFunction, WordDocumentDataStore>(calcConverter, new WordDocumentDataStore(wordDocument));
        }

        /// <summary>
        /// A blank mapping, including a question or calculation that was not found, yields the
        /// description alone; otherwise the prefix and mapping are wrapped in bold tags and a
        /// non-blank description follows on a new line.
        /// </summary>
        private string GetDisplayText(string prefix, string mapping, string description)
        {
            if (string.IsNullOrWhiteSpace(mapping))
            {
                return description;
            }
            var sb = new StringBuilder("<b>" + prefix + " " + mapping + "</b>");
            if (!string.IsNullOrWhiteSpace(description))
            {
                sb.AppendLine();
                sb.Append(description);
            }
            return sb.ToString();
        }

        public string GetPreviewText(LeapValue conditionMapping, string description)
        {
            if (conditionMapping == null)
            {
                return string.Empty;
            }
            var mapping = conditionMapping.Mapping;
            // Response and Functions treat the mapping as a lookup key, while MatterField and
            // Application show the mapping text itself.
            switch (conditionMapping.MappingType)
            {
                case MappingType.Response:
                    var question = _questionsRepository.Get(mapping);
                    return GetDisplayText("Question", question?.Name ?? string.Empty, description);
                case MappingType.Functions:
                    var func = _calcRepository.Get(mapping);
                    return GetDisplayText("Calculation", func?.DisplayText ?? string.Empty, description);
                case MappingType.MatterField:
                    return GetDisplayText("MatterField", mapping, description);
                case MappingType.Application:
                    return GetDisplayText("AppData", mapping, description);
            }
            // Any other mapping type gives an empty preview.
            return string.Empty;
        }
    }
}
