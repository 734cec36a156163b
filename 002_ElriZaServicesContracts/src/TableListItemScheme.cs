/*
 * Summary row for one table in a TablesQueryResponse. ApiHost is a plain string here, not the
 * APIHostData object used by the fuller table responses.
 */
using ElriZa.Services.Models;

public class TableListItemScheme
{
    public string Id { get; set; }
    public string Name { get; set; }
    public string JsName { get; set; }
    public string DocName { get; set; }
    public string TableType { get; set; }
    public bool IsBasedOnCard { get; set; }
    public bool IsLegalRates { get; set; }
    public bool IsAPITable { get; set; }
    public bool IsSingleton { get; set; }
    public string ApiHost { get; set; }
    public string ApiEndpoint { get; set; }
    public string ApiSchema { get; set; }
}
