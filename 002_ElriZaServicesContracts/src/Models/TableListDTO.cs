/*
 * Flat table listing entry: ids and names, several boolean table traits, a type string, and the
 * API schema kept as a string rather than a parsed JSchema.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class TableListDTO
    {
        public string TableId { get; set; }
        public string Name { get; set; }
        public string DocName { get; set; }
        public string JsName { get; set; }
        public bool BasedOnCard { get; set; }
        public bool LegalRates { get; set; }
        public bool APITable { get; set; }
        public bool Singleton { get; set; }
        public string TableType { get; set; }
        public string ApiSchema { get; set; }
    }
}
