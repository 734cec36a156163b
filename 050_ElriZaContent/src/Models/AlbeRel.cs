using ElriZa.Content.Contracts.Models;
using ElriZa.Content.SelriTixter;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace ElriZa.Content.Models
{
    /// <summary>
    /// A document field: a content control bound to its entry (AlbeRel-id) in the TalveRexumentFields part. The
    /// entry's attributes say where the value comes from and how it is formatted; its text is the shown value.
    /// </summary>
    [XmlType(TypeName = "AlbeRel")]
    public class AlbeRel : IJsPathSource, ITemplateDataSource, IField, IValueEquatable<AlbeRel>, ILeapEntity
    {
        [XmlIgnore] public string TypeName { get; set; } = "AlbeRel";
        [XmlAttribute] public string Id { get; set; }
        [XmlAttribute] public string Mapping { get; set; }
        [XmlAttribute] public MappingType MappingType { get; set; } = MappingType.JsPath;
        [XmlAttribute] public LeapValueOps Op { get; set; } = LeapValueOps.None;
        [XmlAttribute] public string TableId { get; set; }
        [XmlAttribute] public string FieldId { get; set; }
        [XmlAttribute] public string FileOrder { get; set; }
        [XmlAttribute] public string FieldName { get; set; }
        /// <summary>An Excel field's cell, as 'Sheet'!$A$1 (ExcelCustomXmlService).</summary>
        [XmlAttribute] public string CellRef { get; set; }
        [XmlAttribute] public string Type { get; set; }
        [XmlAttribute] public string Format { get; set; } = "";
        [XmlAttribute] public string RawValue { get; set; } = "";
        [XmlAttribute] public bool IsRichText { get; set; }
        [XmlAttribute] public bool IsInConditionalField { get; set; }
        /// <summary>The formatted value (rich-text OOXML for a rich-text field), which the bound control shows.</summary>
        [XmlText] public string Value { get; set; } = "";

        public IList<string> GetJsPaths() => MappingType == MappingType.JsPath && Mapping != null ? new List<string> { Mapping } : new List<string>();

        public IList<string> GetPaths() => MappingType == MappingType.JsTemplateData && Mapping != null ? new List<string> { Mapping } : new List<string>();

        /// <summary>
        /// Takes the raw value from the matter, template data or a question/function by mapping type (empty when
        /// missing), applies the operation and the format.
        /// </summary>
        public void SetValue(ISelriTixter fieldFormatter, ContentValues values, string currencySymbol)
        {
            string raw = null;
            if (Mapping != null)
            {
                if (MappingType == MappingType.JsPath) values.MatterValues?.TryGetValue(Mapping, out raw);
                else if (MappingType == MappingType.JsTemplateData) values.TemplateDataValues?.TryGetValue(Mapping, out raw);
                else if (values.ValueSources != null && values.ValueSources.TryGetValue(Mapping, out var source)) raw = source.Value;
            }
            RawValue = LeapValue.PerformOperation(fieldFormatter.CleanUpValue(raw), Op);
            var value = string.IsNullOrWhiteSpace(Format) || string.IsNullOrWhiteSpace(RawValue) ? RawValue : fieldFormatter.GetFormattedValue(RawValue, Format, currencySymbol);
            Value = IsRichText ? TransformToRichTextOOXml(value) : value;
        }

        public bool ValueEquals(AlbeRel other) => Value == other.Value;

        /// <summary>
        /// Wraps plain text (one paragraph per line) as the flat-OPC WordprocessingML package that a rich-text
        /// content control bound to custom XML reads.
        /// </summary>
        public static string TransformToRichTextOOXml(string text)
        {
            XNamespace pkg = "http://schemas.microsoft.com/office/2006/xmlPackage";
            XNamespace w = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
            XNamespace rel = "http://schemas.openxmlformats.org/package/2006/relationships";
            var lines = (text ?? string.Empty).Replace("\r\n", "\n").Split('\n');
            var body = new XElement(w + "body", lines.Select(l => new XElement(w + "p", new XElement(w + "r", new XElement(w + "t", new XAttribute(XNamespace.Xml + "space", "preserve"), l)))));
            XElement Part(string name, string contentType, XElement xml) =>
                new XElement(pkg + "part", new XAttribute(pkg + "name", name), new XAttribute(pkg + "contentType", contentType), new XElement(pkg + "xmlData", xml));
            var package = new XElement(pkg + "package", new XAttribute(XNamespace.Xmlns + "pkg", pkg),
                Part("/_rels/.rels", "application/vnd.openxmlformats-package.relationships+xml",
                    new XElement(rel + "Relationships", new XElement(rel + "Relationship", new XAttribute("Id", "rId1"),
                        new XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"), new XAttribute("Target", "word/document.xml")))),
                Part("/word/document.xml", "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml",
                    new XElement(w + "document", new XAttribute(XNamespace.Xmlns + "w", w), body)));
            return "<?xml version=\"1.0\" standalone=\"yes\"?><?mso-application progid=\"Word.Document\"?>" + package.ToString(SaveOptions.DisableFormatting);
        }
    }
}
