using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Robin.ConditionalFields;
using ElriZa.Services;
using Microsoft.Office.Interop.Word;
using Xunit;

namespace ElriZa.Robin.Tests
{
    /// <summary>
    /// The conditional fields pane's list, run on the Word stand-in: what the pane shows is read
    /// from, and written back to, the document's custom XML.
    /// </summary>
    [Collection("host")]
    public class ConditionalFieldsPaneTests
    {
        private readonly Document _document = new Application().Documents.Add();

        public ConditionalFieldsPaneTests(RobinHost host)
        {
        }

        private static LeapConditionalField Field(string id, string name, string defaultValue = null) => new LeapConditionalField
        {
            Id = id,
            Name = name,
            DefaultValue = defaultValue,
            ConditionalValues = new List<ConditionalValue>
            {
                new ConditionalValue { Test = "Yes", Value = "agreed" },
                new ConditionalValue { Test = LeapConditionalField.TEST_EMPTY, Value = "" }
            }
        };

        private ConditionalFieldListUserControlViewModel OpenPane()
        {
            return new ConditionalFieldListUserControlViewModel(new Context { CurrentDocument = new TalveRexumentInfo { WordDocument = _document } });
        }

        private IList<LeapConditionalField> Stored()
        {
            return CustomXmlServiceFactory.CreateLeapConditionalFieldService(new WordDocumentDataStore(_document)).getConditionalFields();
        }

        [Fact]
        public void The_pane_lists_the_documents_fields_and_a_reorder_is_stored_in_the_document()
        {
            var service = new ConditionalFieldContentControlService();
            service.AddOrUpdateConditionalFieldCustomXml(_document, Field("1", "Greeting"));
            service.AddOrUpdateConditionalFieldCustomXml(_document, Field("2", "Closing"));

            var pane = OpenPane();
            Assert.Equal(new[] { "Greeting", "Closing" }, pane.ConditionalFields.Select(f => f.Name));

            pane.ConditionalFields.Move(1, 0);
            pane.UpdateOrders();

            Assert.Equal(new[] { "Closing", "Greeting" }, Stored().Select(f => f.Name));
            Assert.Equal(new[] { "Closing", "Greeting" }, OpenPane().ConditionalFields.Select(f => f.Name));
        }

        [Fact]
        public void A_stored_default_value_is_the_last_row_and_goes_back_into_DefaultValue_when_saved()
        {
            new ConditionalFieldContentControlService().AddOrUpdateConditionalFieldCustomXml(_document, Field("1", "Greeting", "otherwise"));
            var pane = OpenPane();
            var field = pane.ConditionalFields.Single();

            // Rows: the two stored tests, then the default as the else row.
            Assert.Equal(new[] { ConditionalValueTypes.Custom, ConditionalValueTypes.IsEmpty, ConditionalValueTypes.Else },
                field.ConditionalValueModels.Select(v => v.ConditionalValueType).ToArray());

            field.ConditionalValueModels[0].ConditionalValueType = ConditionalValueTypes.IsNotEqualTo;
            field.ConditionalValueModels.Last().Source.Value = "in any other case";
            pane.SaveConditionalField(field);

            var stored = Stored().Single();
            Assert.Equal("in any other case", stored.DefaultValue);
            Assert.Equal(new[] { "Yes", LeapConditionalField.TEST_EMPTY }, stored.ConditionalValues.Select(v => v.Test));
            // A "not equal" row is kept as the same test, inverted.
            Assert.True(stored.ConditionalValues[0].Inverse);
            Assert.False(stored.ConditionalValues[1].Inverse);
        }

        [Fact]
        public void With_a_stored_default_the_chosen_row_and_the_stored_index_match()
        {
            var stored = Field("1", "Greeting", "otherwise");
            stored.ValueIndex = 0;
            new ConditionalFieldContentControlService().AddOrUpdateConditionalFieldCustomXml(_document, stored);
            var pane = OpenPane();
            var field = pane.ConditionalFields.Single();

            Assert.Equal("Yes", field.ConditionalValueModels[field.GetUIValueIndexFromValueIndex()].Source.Test);

            field.SelectedConditionalValueModel = field.ConditionalValueModels.Last();
            pane.SaveConditionalField(field);
            Assert.Equal(-1, Stored().Single().ValueIndex);
        }
    }
}
