/*
 * Fills a PDF's form fields from an XML file, or exports a PDF's form data to XML. MergePDF opens
 * the PDF once to see whether it has XFA field names, then hands off to either the XFA path, which
 * sets matching fields by name, or the standard-form path. The standard-form path first flattens
 * nested field elements into dotted names and imports the result. When the source and destination
 * paths are equal, that path works from a copy in the system temp directory, held in the shared
 * TempDataDirectory field.
 */
using Aspose.Pdf;
using Aspose.Pdf.Forms;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace PDFMergerLibrary
{
    public static class PDFMerger
    {
        public static void InitAspose()
        {
            var license = new Aspose.Pdf.License();
            license.SetLicense("Aspose.Total.lic");
        }

        /// <summary>
        /// Imports an XML file onto a PDF file.
        /// </summary>
        /// <param name="sourcePDFPath">The path to the PDF file.</param>
        /// <param name="sourceXMLPath">The path to the XML file.</param>
        /// <param name="destination">The destination where the modified PDF is stored.</param>
        public static void MergePDF(string sourcePDFPath, string sourceXMLPath, string destination)
        {
            //Determine if it is an XFA PDF
            var xfa = false;
            // The stream is closed before either merge method runs, so that method can open the
            // same file again.
            using (var file = new System.IO.FileStream(sourcePDFPath, System.IO.FileMode.Open))
            {
                var source = new Aspose.Pdf.Document(file);

                // If any link in the chain is null, or the field list is empty, the pattern fails
                // and the standard-form path is used.
                if (source?.Form?.XFA?.FieldNames?.ToList() is List<string> fields && fields.Any())
                {
                    xfa = true;
                }
            }

            if (xfa)
            {
                MergeXFA(sourcePDFPath, sourceXMLPath, destination);
            }
            else
            {
                MergeNormalPDF(sourcePDFPath, sourceXMLPath, destination);
            }
        }

        private static void MergeXFA(string sourcePDFPath, string sourceXMLPath, string destination)
        {
            using (var file = new System.IO.FileStream(sourcePDFPath, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite))
            {
                //Load the document to modify
                var source = new Aspose.Pdf.Document(file);

                //Find all the fields in the XML file
                var xml = XDocument.Load(sourceXMLPath);
                // Descendants matches "field" elements at any depth, and Value joins all of their
                // nested text; an element without a name attribute makes this throw.
                var fields = xml.Root.Descendants("field")?.Select(f => new { Name = f.Attribute("name").Value, Value = f.Value });

                //Find those fields in the PDF file and update
                var fieldNames = source.Form.XFA.FieldNames.ToList();
                foreach (var f in fields)
                {
                    // XML fields whose names the PDF lacks are skipped without error.
                    if (fieldNames.Contains(f.Name))
                    {
                        source.Form.XFA[f.Name] = f.Value;
                    }
                }

                // When the paths match, the document is saved back to its source rather than to a
                // path the open stream holds.
                if (sourcePDFPath == destination)
                {
                    source.Save();
                }
                else
                {
                    source.Save(destination);
                }
            }
        }

        private static void MergeNormalPDF(string sourcePDFPath, string sourceXMLPath, string destination)
        {
            var doc = XDocument.Load(sourceXMLPath);

            // ToList is needed because Elements() is lazy, and the Remove on the next line would
            // otherwise leave nothing to flatten.
            var flattenedXMLStructures = doc.Root.Elements().Select(FlattenXML).ToList();
            doc.Root.Elements().Remove();

            doc.Root.Add(flattenedXMLStructures);

            var ms = new MemoryStream();
            doc.Save(ms);

            var tempPDFPath = sourcePDFPath;
            // The form reads from a temp copy so it can write over the original at destination.
            if (sourcePDFPath == destination)
            {
                tempPDFPath = CopySourceToTempLocation(sourcePDFPath);
            }

            //Load the PDF document
            ms.Position = 0;
            Aspose.Pdf.Facades.Form form = new Aspose.Pdf.Facades.Form(tempPDFPath);
            form.ImportXml(ms);
            form.Save(destination);
            form.Close();

            if (sourcePDFPath == destination)
            {
                DeleteTempLocation(tempPDFPath);
            }
        }

        /// <summary>
        /// Renames leaf elements in place. For example, field a containing b containing c returns
        /// c, which is renamed "b.c" inside b's call and then "a.b.c" in a's. Only children named
        /// "field" count, so an element without them is returned unchanged.
        /// </summary>
        private static List<XElement> FlattenXML(XElement element)
        {
            var results = new List<XElement>();

            var childElements = element.Elements("field");
            if (!childElements.Any())
            {
                results.Add(element);
            }
            else
            {
                foreach (var child in childElements)
                {
                    var flattenedStructures = FlattenXML(child);
                    foreach (var item in flattenedStructures)
                    {
                        item.Attribute("name").Value = element.Attribute("name").Value + "." + item.Attribute("name").Value;
                        results.Add(item);
                    }
                }
            }

            return results;
        }
        private static string CopySourceToTempLocation(string sourcePDFPath)
        {
            if (!Directory.Exists(TempDataDirectory))
            {
                Directory.CreateDirectory(TempDataDirectory);
            }

            // The copy keeps the source's file name, and overwrite replaces any earlier copy with
            // that name.
            var destPath = Path.Combine(TempDataDirectory, Path.GetFileName(sourcePDFPath));
            File.Copy(sourcePDFPath, destPath, overwrite: true);

            return destPath;
        }

        private static void DeleteTempLocation(string tempPDFPath)
        {
            // Only paths that contain the temp directory are deleted, so an ordinary source path
            // is left in place.
            if (tempPDFPath.Contains(TempDataDirectory) && File.Exists(tempPDFPath))
            {
                File.Delete(tempPDFPath);
            }
        }

        private static string TempDataDirectory = Path.GetTempPath();

        public static void ExportPDFToXML(string sourcePDFPath, string destination)
        {
            var form = new Aspose.Pdf.Facades.Form(sourcePDFPath);
            using (var file = new FileStream(destination, FileMode.Create))
            {
                form.ExportXml(file);
            }
        }
    }
}
