/*
 * Turns the template stored in a Word document into a name-sorted list of WordAppTemplate items.
 * GetWordAppTemplates reads the template and passes it, with the document's token and region, to
 * the metadata service. LoadFields then maps tables, single values and groups, using
 * CreateWordAppTemplate to copy each field. Each group becomes one item whose children sit in
 * GroupedValues.
 */
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Templates.AppData;

namespace ElriZa.Services
{
    public class WordAppTemplateDataService : IWordAppTemplateDataService
    {
        private ITemplateDataMetadataService _templateDataMetadataService;

        public WordAppTemplateDataService(ITemplateDataMetadataService templateDataMetadataService )
        {
            _templateDataMetadataService = templateDataMetadataService;
        }

        public List<WordAppTemplate> GetWordAppTemplates(ITalveRexumentInfo talveRexumentInfo)
        {
            var templateDataStore = new TemplateDataStore();
            // When the document holds no template this is null, and the method then returns null
            // too.
            var leapTemplate = templateDataStore.GetTemplate(talveRexumentInfo.WordDocument);
            if (leapTemplate == null)
            {
                return null;
            }
            // The metadata call runs on the template object before mapping, so the fields are read
            // only after it returns.
            _templateDataMetadataService.GetMetadataFromApi(leapTemplate, talveRexumentInfo.Token, talveRexumentInfo.Region);
            return LoadFields(leapTemplate);  
        }

        /// <summary>
        /// The list is created lazily, so a template with no tables, single values or groups yields
        /// null rather than an empty list. For example, table B, single value A and group C end up
        /// as A, B, C after the final sort.
        /// </summary>
        private List<WordAppTemplate> LoadFields(LeapTemplate leapTemplate)
        {
            List<WordAppTemplate> wordAppTemplate = null;
            foreach (var tableValue in leapTemplate.Tables)
            {
                if (wordAppTemplate is null)
                {
                    wordAppTemplate = new List<WordAppTemplate>();
                }
                wordAppTemplate.Add(CreateWordAppTemplate(tableValue));
            }

            foreach (var singleValue in leapTemplate.SingleValues)
            {
                if (wordAppTemplate is null)
                {
                    wordAppTemplate = new List<WordAppTemplate>();
                }
                wordAppTemplate.Add(CreateWordAppTemplate(singleValue));
            }

            foreach (var groupedSingleValues in leapTemplate.GroupedSingleValues.OrderBy(a => a.Name))
            {
                // A group contributes one item carrying only Name and Id. Its fields keep their
                // source order in GroupedValues, and a group without fields leaves GroupedValues
                // null.
                var wordAppGroupTemplate = new WordAppTemplate()
                {
                    Name = groupedSingleValues.Name,
                    Id = groupedSingleValues.Id
                };
                foreach (var singleValue in groupedSingleValues.Fields)
                {
                    if (wordAppGroupTemplate.GroupedValues is null)
                    {
                        wordAppGroupTemplate.GroupedValues = new List<WordAppTemplate>();
                    }
                    wordAppGroupTemplate.GroupedValues.Add(CreateWordAppTemplate(singleValue));
                }

                if (wordAppTemplate is null)
                {
                    wordAppTemplate = new List<WordAppTemplate>();
                }
                wordAppTemplate.Add(wordAppGroupTemplate);
            }

            // This sort over all items overrides the by-name ordering of groups above. OrderBy is
            // stable, so items with equal names keep insertion order: tables, then single values,
            // then groups.
            wordAppTemplate = wordAppTemplate?.OrderBy(a => a.Name).ToList();
            return wordAppTemplate;
        }

        /// <summary>
        /// TemplateType records the runtime type, the only field that tells a table item from a
        /// single-value item once mapped.
        /// </summary>
        private WordAppTemplate CreateWordAppTemplate(TemplateItemBase tableValue)
        {
            // A null item maps to null.
            if (tableValue is null)
            {
                return null;
            }
            var wordAppTemplate = new WordAppTemplate()
            {
                Id = tableValue.Id,
                Name = tableValue.Name,
                DisplayName = tableValue.DisplayName,
                TemplateFieldDataType = tableValue.DataType,
                XPath = tableValue.XPath,
                TemplateType = tableValue.GetType(),
             };
            return wordAppTemplate;
        }
    }
}
