/*
 * Carries one string, serialized as the dataString XML element.
 */
#region

using System.Xml.Serialization;

#endregion

namespace ElriZa.Content.Models
{
    public class RenmeNiaAddInData
    {
        [XmlElement("dataString")] public string DataString { get; set; }
    }
}
