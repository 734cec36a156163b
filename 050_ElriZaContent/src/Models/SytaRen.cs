/*
 * XML record of a mapping's identity (id, mapping type, table and field ids) and a list of
 * property names.
 */
#region

using System.Collections.Generic;
using System.Xml.Serialization;
using ElriZa.Content.Contracts.Models;

#endregion

namespace ElriZa.Content.Models
{
    public class SytaRen
    {
        [XmlElement] public string Id { get; set; }

        [XmlElement] public MappingType MappingType { get; set; }

        [XmlElement] public string TableId { get; set; }

        [XmlElement] public string FieldId { get; set; }

        /// <summary>
        /// Starts empty; each entry is written as a Property element holding the name as text.
        /// </summary>
        [XmlArrayItem("Property")] public List<ObjectProperty> Properties { get; set; } = new List<ObjectProperty>();
    }

    public class ObjectProperty
    {
        [XmlText] public string Name { get; set; }

        /// <summary>
        /// Parameterless constructor that XmlSerializer needs to create instances.
        /// </summary>
        public ObjectProperty()
        {
        }

        public ObjectProperty(string name)
        {
            Name = name;
        }
    }
}
