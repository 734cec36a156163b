// Stand-in for the PDF reader (Acrobat / Reader), a host program that is not rebuilt: started as
// `AcroRd32.exe [/n] "<pdf>"`, it shows what a person would see (title, pages, form field values) on its
// console, keeps the document open for a few seconds as a reader would, then closes.
using System;
using System.Linq;
using System.Threading;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace AcroRd32
{
    static class Program
    {
        static int Main(string[] args)
        {
            var file = args.LastOrDefault(a => a != "/n");
            if (file == null)
            {
                Console.Error.WriteLine("No document given.");
                return 1;
            }

            using (var pdf = PdfReader.Open(file, PdfDocumentOpenMode.Import))
            {
                Console.WriteLine($"Reader: {file} \"{pdf.Info.Title}\", {pdf.PageCount} page(s)");
                Show(pdf.Internals.Catalog.Elements.GetDictionary("/AcroForm")?.Elements.GetArray("/Fields"), "");
            }

            Thread.Sleep(3000);
            Console.WriteLine("Reader closed.");
            return 0;
        }

        private static void Show(PdfArray fields, string prefix)
        {
            for (var i = 0; fields != null && i < fields.Elements.Count; i++)
            {
                var field = fields.Elements.GetDictionary(i);
                var name = prefix + field.Elements.GetString("/T");
                if (field.Elements.GetArray("/Kids") is PdfArray kids)
                {
                    Show(kids, name + ".");
                }
                else
                {
                    Console.WriteLine($"  {name} = {(field.Elements["/V"] as PdfString)?.Value}");
                }
            }
        }
    }
}
