// Stand-in for Aspose.Words.Markup (StructuredDocumentTag, CustomXmlPartCollection, CustomXmlPart), with only
// the members the parts call: content controls (w:sdt) and the custom XML parts of an OpenXml document.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.CustomXmlDataProperties;
using DocumentFormat.OpenXml.Packaging;

namespace Aspose.Words.Markup
{
    /// <summary>A content control; its child nodes are those of its content (w:sdtContent).</summary>
    public partial class StructuredDocumentTag : CompositeNode
    {
        internal StructuredDocumentTag(OpenXmlElement element) : base(element)
        {
        }

        private OpenXmlElement Content => Element.ChildElements.FirstOrDefault(c => c.LocalName == "sdtContent");

        public override Node FirstChild => Wrap(Content?.FirstChild);

        public override bool HasChildNodes => Content?.HasChildren ?? false;
    }

    public partial class CustomXmlPartCollection
    {
        private readonly MainDocumentPart main;
        private readonly List<CustomXmlPart> parts;

        internal CustomXmlPartCollection(MainDocumentPart main)
        {
            this.main = main;
            parts = main?.CustomXmlParts.Select(p => new CustomXmlPart(p)).ToList() ?? new List<CustomXmlPart>();
        }

        public int Count => parts.Count;

        public CustomXmlPart this[int index] => parts[index];

        public void RemoveAt(int index)
        {
            main.DeletePart(parts[index].Part);
            parts.RemoveAt(index);
        }
    }

    public partial class CustomXmlPart
    {
        internal CustomXmlPart(DocumentFormat.OpenXml.Packaging.CustomXmlPart part)
        {
            Part = part;
        }

        internal DocumentFormat.OpenXml.Packaging.CustomXmlPart Part { get; }

        /// <summary>The schema references the part's properties name.</summary>
        public CustomXmlSchemaCollection Schemas => new CustomXmlSchemaCollection(
            Part.CustomXmlPropertiesPart?.DataStoreItem?.SchemaReferences?.Elements<SchemaReference>().Select(s => s.Uri?.Value).Where(u => u != null).ToList() ?? new List<string>());
    }

    public partial class CustomXmlSchemaCollection : IEnumerable<string>
    {
        private readonly List<string> schemas;

        internal CustomXmlSchemaCollection(List<string> schemas)
        {
            this.schemas = schemas;
        }

        public int Count => schemas.Count;

        public IEnumerator<string> GetEnumerator() => schemas.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => schemas.GetEnumerator();
    }
}
