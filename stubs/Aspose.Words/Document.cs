// Stand-in for Aspose.Words.Document, with only the members the parts call, handing .docx on to
// DocumentFormat.OpenXml. A binary .doc (no served package reads it) is a plain stand-in: no nodes, saved as loaded.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;

namespace Aspose.Words
{
    public partial class Document : CompositeNode
    {
        private readonly MemoryStream data;

        internal WordprocessingDocument Package { get; }

        public Document(string fileName) : base(null)
        {
            OriginalFileName = fileName;
            data = new MemoryStream();
            var bytes = File.ReadAllBytes(fileName);
            data.Write(bytes, 0, bytes.Length);
            // Binary Word files start with the OLE compound file signature.
            if (bytes.Length >= 4 && bytes[0] == 0xD0 && bytes[1] == 0xCF && bytes[2] == 0x11 && bytes[3] == 0xE0)
            {
                return;
            }

            Package = WordprocessingDocument.Open(data, true);
        }

        public string OriginalFileName { get; }

        /// <summary>The document body, headers and footers.</summary>
        internal IEnumerable<OpenXmlElement> Roots
        {
            get
            {
                var main = Package?.MainDocumentPart;
                if (main == null)
                {
                    return Enumerable.Empty<OpenXmlElement>();
                }

                return new OpenXmlElement[] { main.Document }
                    .Concat(main.HeaderParts.Select(h => h.Header))
                    .Concat(main.FooterParts.Select(f => f.Footer))
                    .Where(r => r != null);
            }
        }

        public override Range Range => new Range(Roots);

        public override NodeCollection GetChildNodes(NodeType nodeType, bool isDeep)
        {
            return new NodeCollection(Roots, nodeType, isDeep);
        }

        public Markup.CustomXmlPartCollection CustomXmlParts => new Markup.CustomXmlPartCollection(Package?.MainDocumentPart);

        /// <summary>
        /// Field results are kept as the file stores them; Word works them out again when it shows the document.
        /// </summary>
        public void UpdateFields()
        {
        }

        public void Save(string fileName)
        {
            Package?.Save();
            File.WriteAllBytes(fileName, data.ToArray());
        }
    }
}
