// Stand-in for Aspose.Pdf.Facades.Form, with only the members the parts call: AcroForm field values imported
// from and exported to the toolkit's XML form data (<fields><field name="a.b"><value>v</value></field></fields>),
// handed on to PDFsharp.
using System.IO;
using System.Linq;
using System.Xml.Linq;
using PdfSharp.Pdf;
using PdfSharp.Pdf.AcroForms;
using PdfSharp.Pdf.IO;

namespace Aspose.Pdf.Facades
{
    public partial class Form
    {
        private PdfDocument pdf;

        public Form(string srcFileName)
        {
            FallbackFonts.Ensure();
            pdf = PdfReader.Open(srcFileName, PdfDocumentOpenMode.Modify);
        }

        /// <summary>Sets each field the XML names; names the form lacks are skipped.</summary>
        public void ImportXml(Stream inputXmlStream)
        {
            var fields = pdf.AcroForm?.Fields;
            if (fields == null)
            {
                return;
            }

            foreach (var element in XDocument.Load(inputXmlStream).Descendants("field").Where(f => !f.Elements("field").Any()))
            {
                var name = string.Join(".", element.AncestorsAndSelf("field").Reverse().Select(f => (string)f.Attribute("name")));
                var field = fields[name];
                var value = (element.Element("value") ?? element).Value;
                if (field is PdfCheckBoxField checkBox)
                {
                    checkBox.Checked = value.Equals("On", System.StringComparison.OrdinalIgnoreCase) || value.Equals("Yes", System.StringComparison.OrdinalIgnoreCase) || value.Equals("true", System.StringComparison.OrdinalIgnoreCase);
                }
                else if (field != null && !field.ReadOnly)
                {
                    field.Value = new PdfString(value);
                }
            }

            // Viewers draw the new values themselves.
            pdf.AcroForm.Elements[PdfAcroForm.Keys.NeedAppearances] = new PdfBoolean(true);
        }

        public void ExportXml(Stream outputXmlStream)
        {
            var root = new XElement("fields");
            var fields = pdf.AcroForm?.Fields;
            if (fields != null)
            {
                foreach (var name in fields.DescendantNames)
                {
                    var field = fields[name];
                    var value = field is PdfCheckBoxField checkBox ? (checkBox.Checked ? "On" : "Off") : (field.Value as PdfString)?.Value ?? field.Value?.ToString() ?? "";
                    root.Add(new XElement("field", new XAttribute("name", name), new XElement("value", value)));
                }
            }

            new XDocument(new XDeclaration("1.0", "utf-8", null), root).Save(outputXmlStream);
        }

        public void Save(string destFile)
        {
            pdf.Save(destFile);
        }

        public void Close()
        {
            pdf?.Dispose();
            pdf = null;
        }
    }
}
