/*
 * Command-line entry that loads one .doc or .docx file, flattens its fields, content controls and
 * matching custom XML parts through FieldRemover, and saves the result.
 */
using Aspose.Words;
using Aspose.Words.Fields;
using System;
using System.Linq;

namespace MergeFieldRemover
{
    public class Program
    {
        static string[] supportedFormats = new string[] { ".doc", ".docx" };

        public static void Main(string[] args)
        {
            try
            {
                string sourcePath = args[0];
                // Source and target are the same argument, so the file is overwritten in place.
                string targetPath = args[0];

                new License().SetLicense("Aspose.Total.lic");

                // Lowercasing lets .DOCX match, and any other extension leaves the file untouched.
                string extension = System.IO.Path.GetExtension(sourcePath).ToLower();
                if (supportedFormats.Contains(extension))
                {
                    RemoveFields(sourcePath, targetPath);
                }
            }
            catch
            { }
        }

        public static void RemoveFields(string inputFilePath, string outputFilePath)
        {
            ConvertMergeFieldsToStaticText(new Document(inputFilePath), outputFilePath);
        }

        public static bool ConvertMergeFieldsToStaticText(Document asposeDocument, string saveFilePath = null)
        {
            FieldRemover fieldRemover = new FieldRemover();
            fieldRemover.ConvertFieldsToStaticText(asposeDocument);
            fieldRemover.ConvertContentControlToStaticText(asposeDocument);
            fieldRemover.RemoveCustomXMLPart(asposeDocument);
            // Fields of types not unlinked above are recalculated before saving.
            asposeDocument.UpdateFields();

            // A null or whitespace path falls back to the name the document was loaded from.
            string saveFileName = !string.IsNullOrWhiteSpace(saveFilePath) ? saveFilePath : asposeDocument.OriginalFileName;
            asposeDocument.Save(saveFileName);

            return true;
        }
    }
}
