/*
 * Names the six XML strings, one per field or ask kind, that ICustomXmlFieldsParser.Parse accepts;
 * UpdateCustomXmlPartsRequest implements it.
 */
namespace ElriZa.Core.DTOs
{
    public interface ICustomXmlFields
    {
        string AlbeRelsXml { get; set; }
        string LeapTableFieldsXml { get; set; }
        string LeapAsksXml { get; set; }
        string LeapFunctionsXml { get; set; }
        string LeapConditionalFieldsXml { get; set; }
        string LeapBookmarkFieldsXml { get; set; }
    }
}
