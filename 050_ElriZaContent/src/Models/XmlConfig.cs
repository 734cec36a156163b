/*
 * Holds XML mapping settings as plain properties, with entity namespaces and element-based data on
 * by default and entity id tags and single-entity mode off.
 */
namespace ElriZa.Content.Models
{
    public class XmlConfig
    {
        public bool EntityHasNamespace { get; set; } = true;

        public string XmlNameSpace { get; set; }

        public string RootElemenName { get; set; }

        public string ElementName { get; set; }

        public bool UsingElementsForData { get; set; } = true;

        public bool HasIdOnEntityTag { get; set; } = false;

        public bool IsSingleEntityOnly { get; set; } = false;
    }
}
