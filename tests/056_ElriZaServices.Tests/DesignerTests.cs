using System;
using System.Collections.Generic;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using Xunit;

namespace ElriZa.Services.Tests
{
    /// <summary>The template designer's helpers: sample rows from a schema, missing-dependency messages.</summary>
    public class DesignerTests
    {
        [Fact]
        public void Sample_rows_take_one_schema_example_each()
        {
            var schema = new JSchema();
            schema.ExtensionData["examples"] = new JArray("Ann", "Bob");
            var prop = new KeyValuePair<string, JSchema>("name", schema);

            Assert.Equal("Ann", DummyData.GetSampleData(prop, 0));
            Assert.Equal("Bob", DummyData.GetSampleData(prop, 1));
            Assert.Equal("Bob", DummyData.GetSampleData(prop, 5));
        }

        [Fact]
        public void Missing_questions_are_reported_for_a_question_without_condition_and_a_calculation_without_defaults()
        {
            var store = new WordDocumentDataStore(new Application().Documents.Add());
            var service = new DependenciesService(CustomXmlServiceFactory.CreateLeapAskService(store), CustomXmlServiceFactory.CreateLeapFunctionService(store));
            var ask = new LeapAsk { Id = "A2", Name = "Spouse" };
            ask.PromptParameters.Add(new LeapAskPromptParameter { MappingType = MappingType.DependentLeapAsk, Mapping = "A1", ParameterName = "Married" });
            var function = new LeapFunction { Id = "F1", Name = "Total" };
            function.Parameters.Add(new LeapFunctionParameter { Name = "Rate" });

            Assert.Equal("Cannot find question 'Married' (referenced by 'Spouse')." + Environment.NewLine,
                service.GetMissingDependenciesMessage(new DependenciesClipboardData(new[] { ask }, new[] { function })));
        }
    }
}
