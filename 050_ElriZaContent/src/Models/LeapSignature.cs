/*
 * XML record of type LEAPSignature linking an id and field name to a path written as the JsPath
 * element.
 */
#region

using System.Xml.Serialization;

#endregion

namespace ElriZa.Content.Models
{
    [XmlType(TypeName = "LEAPSignature")]
    public class LeapSignature
    {
        public string Id { get; set; }
        public string FieldName { get; set; }
        [XmlElement("JsPath")] public string Path { get; set; }
    }
}
