/*
 * Full table description: names, type flags, an optional content app and API host binding, and
 * arrays of FieldData, LayoutData and AliasData. Nested objects and arrays stay null when nothing
 * assigns them, so check them before enumerating. IsLegalRates is a string here, while the other
 * Is flags are bool.
 */
using ElriZa.Services.Models;

namespace ElriZa.Services.Models
{
    public class GetTableContentResponse
    {
        public string TableId { get; set; }

        public string Name { get; set; }

        public string DocName { get; set; }

        public string JsName { get; set; }

        public string JsCalc { get; set; }

        public bool IsBasedOnCard { get; set; }

        public string IsLegalRates { get; set; }

        public bool IsAPITable { get; set; }

        public bool IsSingleton { get; set; }

        public bool IsStatic { get; set; }

        public ContentAppData ContentApp { get; set; }

        public string TableType { get; set; }

        public string CardType { get; set; }

        public APIHostData ApiHost { get; set; }

        public string ApiEndpoint { get; set; }

        public string ApiSchema { get; set; }

        public FieldData[] Fields { get; set; }

        public LayoutData[] Layouts { get; set; }

        public AliasData[] Aliases { get; set; }
    }
}
