using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Robin.Common.Mapping;
using ElriZa.Services;
using ElriZa.Templates.AppData;
using Microsoft.Office.Interop.Word;
using Xunit;

namespace ElriZa.Robin.Tests
{
    /// <summary>
    /// The mapping control's question list, read from the asks stored in a Word stand-in document.
    /// </summary>
    [Collection("host")]
    public class MappingAsksTests
    {
        private readonly Document _document = new Application().Documents.Add();

        public MappingAsksTests(RobinHost host)
        {
            new EntityRepository<LeapAsk, IDataStore>(XmlConverterFactory.GetXmlConverter<LeapAsk>(), new WordDocumentDataStore(_document))
                .Save(new List<LeapAsk> { Ask("self", LeapAskUIType.Number), Ask("count", LeapAskUIType.Number), Ask("choices", LeapAskUIType.Checkboxes), Ask("name", LeapAskUIType.String) });
        }

        private static LeapAsk Ask(string id, LeapAskUIType uiType) => new LeapAsk { Id = id, Name = id, UIType = uiType };

        private static bool _warmedUp;

        private MappingViewModel OpenMapping(DataType? allowedDataType, LeapAsk excluded = null, BindingSource source = BindingSource.LEAPAsk)
        {
            // Mono has no PresentationCore: the first compile of a method that names the JS paths
            // view model (whose fields hold WPF types) throws once; later compiles go through.
            if (!_warmedUp)
            {
                _warmedUp = true;
                try { OpenMapping(allowedDataType, excluded, source); } catch (System.TypeLoadException) { }
            }
            return new MappingViewModel(new MappingInputContract
            {
                CurrentDocument = new TalveRexumentInfo { WordDocument = _document },
                AllowedBindingSources = new List<BindingSource> { source },
                RestrictDataType = allowedDataType != null,
                AllowedDataType = allowedDataType,
                MappingTypeToExclude = excluded == null ? MappingType.None : MappingType.LEAPAsk,
                MappingToExcludeFromList = excluded
            }, null);
        }

        [Fact]
        public void A_number_mapping_offers_the_number_questions_but_not_the_question_being_edited()
        {
            var mapping = OpenMapping(DataType.Number, Ask("self", LeapAskUIType.Number));

            Assert.Equal(new[] { "count" }, mapping.Questions.Select(q => q.Id));
        }

        [Fact]
        public void A_multiple_choice_question_cannot_take_a_format()
        {
            var mapping = OpenMapping(null);
            mapping.SelectedQuestion = mapping.Questions.Single(q => q.Id == "name");
            mapping.FieldSelectionChangedCommand.Execute();
            Assert.True(mapping.SelectedFormatEnabled);

            mapping.SelectedQuestion = mapping.Questions.Single(q => q.Id == "choices");
            mapping.FieldSelectionChangedCommand.Execute();
            Assert.False(mapping.SelectedFormatEnabled);
        }

        [Fact]
        public void A_string_mapping_offers_the_template_fields_that_hold_strings()
        {
            new EntityRepository<TalveRexumentData, WordDocumentDataStore>(XmlConverterFactory.GetXmlConverter<TalveRexumentData>(), new WordDocumentDataStore(_document))
                .Save(new TalveRexumentData { Region = "AU" });
            var template = new LeapTemplate("letter", "AU");
            template.SingleValues.Add(new SingleValue("", "salutation", "Dear"));
            template.Tables.Add(new TableValue("parties", new List<string> { "name" }));
            new TemplateDataStore().Save(new TalveRexumentInfo { WordDocument = _document }, template);

            var mapping = OpenMapping(DataType.String, source: BindingSource.LEAPTemplateData);

            Assert.Equal(new[] { "salutation" }, mapping.WordAppTemplates.Select(t => t.Name));
        }
    }
}
