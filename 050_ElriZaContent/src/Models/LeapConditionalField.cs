using ElriZa.Content.Contracts.Models;
using ElriZa.Content.SelriTixter;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    /// <summary>
    /// A field that shows one of several contents (Base64 OOXML) depending on the value of its condition; the
    /// chosen one is ValueIndex (-1: the default value).
    /// </summary>
    [XmlType(TypeName = "LEAPConditionalField")]
    public class LeapConditionalField : IJsPathSource, ITemplateDataSource, IField, IValueEquatable<LeapConditionalField>, ILeapEntity
    {
        public const string TEST_EMPTY = "[EMPTY]";
        public const string TEST_NOTEMPTY = "[NOTEMPTY]";

        [XmlIgnore] public string TypeName { get; set; } = "ConditionalField";
        public string Id { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public LeapValue Condition { get; set; }
        public List<ConditionalValue> ConditionalValues { get; set; } = new List<ConditionalValue>();
        public string DefaultValue { get; set; }
        public int ValueIndex { get; set; } = -1;

        public IList<string> GetJsPaths() => Condition?.MappingType == MappingType.JsPath && Condition.Mapping != null ? new List<string> { Condition.Mapping } : new List<string>();

        public IList<string> GetPaths() => Condition?.MappingType == MappingType.JsTemplateData && Condition.Mapping != null ? new List<string> { Condition.Mapping } : new List<string>();

        /// <summary>
        /// Resolves the condition and picks the first value whose test it meets ("[EMPTY]", "[NOTEMPTY]" or an
        /// equal text; Inverse turns the test round). No condition or no match selects the default (-1).
        /// </summary>
        public void SetValue(ISelriTixter fieldFormatter, ContentValues values, string currencySymbol)
        {
            ValueIndex = -1;
            if (Condition == null) return;
            Condition.Resolve(Name, TypeName, values, fieldFormatter, currencySymbol);
            var value = Condition.Value ?? string.Empty;
            for (var i = 0; i < ConditionalValues.Count; i++)
            {
                var test = ConditionalValues[i].Test;
                var met = test == TEST_EMPTY ? value.Length == 0 : test == TEST_NOTEMPTY ? value.Length > 0 : value == (test ?? string.Empty);
                if (met != ConditionalValues[i].Inverse) { ValueIndex = i; return; }
            }
        }

        public bool ValueEquals(LeapConditionalField other) => ValueIndex == other.ValueIndex;
    }

    /// <summary>One content of a conditional field and the test that selects it.</summary>
    public class ConditionalValue
    {
        public string Test { get; set; }
        public string Value { get; set; }
        public bool Inverse { get; set; }
    }
}
