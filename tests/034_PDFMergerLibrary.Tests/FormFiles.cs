// Test helper (also used by the 012 and 018 tests): makes real PDFs with PDFsharp, an AcroForm with a text
// field "MatterRef" and a field group "Client" holding the text field "Name", and reads their values back.
using System.IO;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace TestFiles
{
    public static class FormFiles
    {
        public static string MakeForm(string path, string title = "Transfer Form")
        {
            var doc = new PdfDocument();
            doc.Info.Title = title;
            var page = doc.AddPage();
            var annots = new PdfArray(doc);
            page.Elements["/Annots"] = annots;

            var client = new PdfDictionary(doc);
            doc.Internals.AddObject(client);
            client.Elements["/T"] = new PdfString("Client");
            var kids = new PdfArray(doc);
            client.Elements["/Kids"] = kids;

            var name = Widget(doc, page, annots, "Name", 700);
            name.Elements["/Parent"] = client.Reference;
            kids.Elements.Add(name.Reference);

            var fields = new PdfArray(doc);
            fields.Elements.Add(client.Reference);
            fields.Elements.Add(Widget(doc, page, annots, "MatterRef", 650).Reference);

            var acroForm = new PdfDictionary(doc);
            acroForm.Elements["/Fields"] = fields;
            doc.Internals.Catalog.Elements["/AcroForm"] = acroForm;
            doc.Save(path);
            return path;
        }

        private static PdfDictionary Widget(PdfDocument doc, PdfPage page, PdfArray annots, string name, double y)
        {
            var field = new PdfDictionary(doc);
            doc.Internals.AddObject(field);
            field.Elements["/FT"] = new PdfName("/Tx");
            field.Elements["/DA"] = new PdfString("/Helv 12 Tf 0 g");
            field.Elements["/T"] = new PdfString(name);
            field.Elements["/Type"] = new PdfName("/Annot");
            field.Elements["/Subtype"] = new PdfName("/Widget");
            field.Elements["/Rect"] = new PdfRectangle(new XRect(50, y, 250, 20));
            field.Elements["/P"] = page.Reference;
            annots.Elements.Add(field.Reference);
            return field;
        }

        /// <summary>The form data XML as LEAP writes it: the group nested, the plain field flat.</summary>
        public static string MakeData(string path, string clientName = "Jane Citizen", string matterRef = "M-1001")
        {
            File.WriteAllText(path,
                "<fields><field name=\"Client\"><field name=\"Name\"><value>" + clientName + "</value></field></field>" +
                "<field name=\"MatterRef\"><value>" + matterRef + "</value></field><field name=\"NotOnForm\"><value>x</value></field></fields>");
            return path;
        }

        /// <summary>A field's value, read from the raw field dictionaries (dotted names for nested fields).</summary>
        public static string Value(string pdfPath, string fieldName)
        {
            using (var doc = PdfReader.Open(pdfPath, PdfDocumentOpenMode.Import))
            {
                var fields = doc.Internals.Catalog.Elements.GetDictionary("/AcroForm").Elements.GetArray("/Fields");
                PdfDictionary field = null;
                foreach (var part in fieldName.Split('.'))
                {
                    field = null;
                    for (var i = 0; fields != null && i < fields.Elements.Count && field == null; i++)
                    {
                        var candidate = fields.Elements.GetDictionary(i);
                        field = candidate.Elements.GetString("/T") == part ? candidate : null;
                    }

                    fields = field?.Elements.GetArray("/Kids");
                }

                return (field?.Elements["/V"] as PdfString)?.Value;
            }
        }
    }
}
