// Stand-in for Aspose.Words, the members the service layer (056) calls beyond the others here: appending one
// document's body to another, a mail merge of MERGEFIELD fields, and unwrapping content controls, over
// DocumentFormat.OpenXml.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public enum ImportFormatMode
    {
        UseDestinationStyles,
        KeepSourceFormatting
    }

    public partial class Document
    {
        /// <summary>The source body's blocks go before this body's final section properties.</summary>
        public void AppendDocument(Document srcDoc, ImportFormatMode importFormatMode)
        {
            var body = Package?.MainDocumentPart?.Document?.Body;
            var sourceBody = srcDoc.Package?.MainDocumentPart?.Document?.Body;
            if (body == null || sourceBody == null) return;
            var last = body.Elements<SectionProperties>().LastOrDefault();
            foreach (var element in sourceBody.ChildElements.Where(e => !(e is SectionProperties)).ToList())
            {
                if (last != null) body.InsertBefore(element.CloneNode(true), last);
                else body.AppendChild(element.CloneNode(true));
            }
        }

        public MailMerging.MailMerge MailMerge => new MailMerging.MailMerge(this);
    }

    public partial class NodeCollection : IEnumerable<Node>
    {
        public IEnumerator<Node> GetEnumerator() => Current.Select(Node.Wrap).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Aspose.Words.Markup
{
    public partial class StructuredDocumentTag
    {
        /// <summary>Keeps the control's content in its place and drops the control.</summary>
        public void RemoveSelfOnly()
        {
            var parent = Element.Parent;
            if (parent == null) return;
            foreach (var child in (Content?.ChildElements.ToList() ?? new List<OpenXmlElement>()))
            {
                parent.InsertBefore(child.CloneNode(true), Element);
            }
            Element.Remove();
        }
    }
}

namespace Aspose.Words.MailMerging
{
    public class MailMerge
    {
        private readonly Document _document;

        internal MailMerge(Document document)
        {
            _document = document;
        }

        /// <summary>Each simple MERGEFIELD named in fieldNames becomes a run with its value.</summary>
        public void Execute(string[] fieldNames, object[] values)
        {
            foreach (var field in _document.Roots.SelectMany(r => r.Descendants<SimpleField>()).ToList())
            {
                var parts = (field.Instruction?.Value ?? string.Empty).Trim().Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length < 2 || parts[0].ToUpperInvariant() != "MERGEFIELD") continue;
                var index = System.Array.FindIndex(fieldNames, n => string.Equals(n, parts[1].Trim('"'), System.StringComparison.OrdinalIgnoreCase));
                if (index < 0 || index >= values.Length) continue;
                field.Parent.ReplaceChild(new Run(new Text(values[index]?.ToString() ?? string.Empty) { Space = SpaceProcessingModeValues.Preserve }), field);
            }
        }
    }
}
