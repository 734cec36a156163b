/*
 * Envelope and body for a table fetched with its fields: names, type flags, an API host binding
 * and a FieldScheme array. IsLegalRates is a bool here, whereas GetTableContentResponse declares
 * it as a string.
 */
using ElriZa.Services.Models;
using System;

namespace ElriZa.Services.Contracts.Models
{
    public class GetTableWithFieldsResponse
    {
        public string Type { get; set; }

        public GetTableWithFieldsDataResponse Data { get; set; }
    }

    public class GetTableWithFieldsDataResponse
    {
        public string Id { get; set; }

        public string Name { get; set; }

        public string DocName { get; set; }

        public string JsName { get; set; }

        public bool IsBasedOnCard { get; set; }

        public bool IsLegalRates { get; set; }

        public bool IsAPITable { get; set; }

        public bool IsSingleton { get; set; }

        public string TableType { get; set; }

        public string CardType { get; set; }

        public APIHostData ApiHost { get; set; }

        public string ApiEndpoint { get; set; }

        public string ApiSchema { get; set; }

        public FieldScheme[] Fields { get; set; }
    }
}
