using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Evaluator;
using ElriZa.Content.Evaluator.Exceptions;
using ElriZa.Content.Models;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace ElriZa.Content.Tests
{
    public class EvaluatorTests
    {
        private const string TemplateData =
            "<ns0:LeapTemplateData xmlns:ns0=\"http://LeapTemplateData.com\" Client=\"Jane Citizen\">" +
            "<ns0:Parties><ns0:item __id=\"r1\" Name=\"Ann\" /><ns0:item __id=\"r2\" Name=\"Bob\" /></ns0:Parties></ns0:LeapTemplateData>";

        [Fact]
        public void EvaluatesTemplateDataPaths()
        {
            var values = new TemplateDataEvaluator().EvaluateXpaths(TemplateData,
                new List<string> { "/ns0:LeapTemplateData[1]/@Client", "/ns0:LeapTemplateData[1]/ns0:Parties[1]", "/ns0:LeapTemplateData[1]/ns0:Missing[1]" });

            Assert.Equal("Jane Citizen", values["/ns0:LeapTemplateData[1]/@Client"]);
            Assert.Contains("Name=\"Bob\"", values["/ns0:LeapTemplateData[1]/ns0:Parties[1]"]);   // a table comes back as its XML
            Assert.Equal("", values["/ns0:LeapTemplateData[1]/ns0:Missing[1]"]);
        }

        [Fact]
        public void ValidationReportsErrorsAndEmptyResults()
        {
            var evaluator = new TemplateDataEvaluator();
            var empty = evaluator.EvaluateXpathWithValidation("", "/ns0:LeapTemplateData[1]");
            var badPath = evaluator.EvaluateXpathWithValidation(TemplateData, "/ns0:LeapTemplateData[");
            var missing = evaluator.EvaluateXpathWithValidation(TemplateData, "/ns0:LeapTemplateData[1]/ns0:Nothing[1]");

            Assert.Equal(("error", "No TemplateDataXml"), (empty.Status, empty.Error));
            Assert.Equal("error", badPath.Status);
            Assert.NotEmpty(badPath.Error);
            Assert.Equal(("ok", ""), (missing.Status, missing.Value));
            Assert.Equal("", evaluator.EvaluateXpath("<not xml", "/a"));
        }

        private static LeapAsk Ask(string id, string defaultValue, string conditionOn = null, string test = null) => new LeapAsk
        {
            Id = id, Name = id, DefaultValue = defaultValue, ConditionTestValue = test,
            Condition = conditionOn == null ? null : new LeapValue { MappingType = MappingType.Rule, Mapping = conditionOn, DisplayName = conditionOn }
        };

        private static ContentValues Values(params IValueSource[] sources) => new ContentValues
        {
            ValueSources = sources.ToDictionary(s => s.Id),
            MatterValues = new Dictionary<string, string> { { "matter.amount", "1500" }, { "matter.client", "" } },
            TemplateDataValues = new Dictionary<string, string>()
        };

        [Fact]
        public void EvaluatesQuestionsInDependencyOrderAndFillsFields()
        {
            var conditional = Ask("b", "shown", "a", "yes");
            var values = Values(conditional, Ask("a", "yes"));
            var manager = new EvaluationManager(new SelriTixter.SelriTixter("en-AU"), null, "$");

            manager.EvaluateValueSources(values, null, "token", "totp", true);
            var amount = new AlbeRel { Id = "f1", Mapping = "matter.amount", Format = "!$#,##0.00" };
            var whenEmpty = new LeapConditionalField { Id = "c1", Condition = new LeapValue { MappingType = MappingType.JsPath, Mapping = "matter.client" },
                ConditionalValues = { new ConditionalValue { Test = "[NOTEMPTY]" }, new ConditionalValue { Test = "[EMPTY]" } } };
            manager.EvaluateFields(values, new List<IField> { amount, whenEmpty });

            Assert.Equal((AskDisplayMode.Enabled, "shown"), (conditional.DisplayType, conditional.Value));
            Assert.Equal(("1500", "$1,500.00"), (amount.RawValue, amount.Value));
            Assert.Equal(1, whenEmpty.ValueIndex);
        }

        [Fact]
        public void UnmetConditionDisablesAndClearsTheQuestion()
        {
            var conditional = Ask("b", "shown", "a", "yes");
            new EvaluationManager(new SelriTixter.SelriTixter("en-AU"), null, "$").EvaluateValueSources(Values(conditional, Ask("a", "no")), null, "", "", true);
            Assert.Equal((AskDisplayMode.Disabled, ""), (conditional.DisplayType, conditional.Value));
        }

        [Fact]
        public void CircularAndMissingDependenciesAreReported()
        {
            var cycle = Values(Ask("a", "", "b", "x"), Ask("b", "", "a", "x"));
            var missing = Values(Ask("a", "", "nowhere", "x"));

            var circular = Assert.Throws<CircularDependencyException>(() => CircularDependencyChecker.CheckForCircularDependency(cycle.ValueSources));
            Assert.Contains("a", circular.Message);
            Assert.Throws<DependencyNotFoundException>(() =>
                new EvaluationManager(new SelriTixter.SelriTixter("en-AU"), null, "$").EvaluateValueSources(missing, null, "", "", false));
        }
    }
}
