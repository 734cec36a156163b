/// <summary>
/// Flat field description used by GetFieldsResponse.Data and GetTableWithFieldsDataResponse.Fields.
/// </summary>
public class FieldScheme
{
    public string Id { get; set; }
    public string TableId { get; set; }
    public string Name { get; set; }
    public string JsName { get; set; }
    public string DocName { get; set; }
    public string Type { get; set; }
    public string DataType { get; set; }
    public string Format { get; set; }
    public bool IsHidden { get; set; }
}
