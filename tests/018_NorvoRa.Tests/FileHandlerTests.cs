using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using Microsoft.Win32;
using PdfSharp.Pdf.IO;
using TestFiles;
using Xunit;

namespace NorvoRa.Tests
{
    /// <summary>
    /// FileHandler.NewFile stops at the licence check, so these start behind it: NewPDFFile / NewXPSFile are
    /// called on the printed file's stream as NewFile hands it on. The target folder comes from the
    /// ElvoBexData registry value (Mono's registry); backslash paths need MONO_IOMAP=all, as .ci/run sets.
    /// </summary>
    public class FileHandlerTests : IDisposable
    {
        private const string Key = @"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software";
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "norvora-" + Guid.NewGuid().ToString("N"))).FullName;
        private string Processing => Path.Combine(dir, "data", "SolvoRo", "Processing");

        public FileHandlerTests()
        {
            Registry.SetValue(Key, "ElvoBexData", Path.Combine(dir, "data"));
        }

        public void Dispose()
        {
            Registry.LocalMachine.OpenSubKey(@"SOFTWARE\LEAP Legal Software", true)?.DeleteValue("ElvoBexData", false);
            Directory.Delete(dir, true);
        }

        private static void Hand(string method, string file)
        {
            var handler = typeof(Extensions).Assembly.GetType("NorvoRa.Application.FileHandler");
            using (var stream = new FileStream(file, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite))
            {
                try
                {
                    handler.GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { stream });
                }
                catch (TargetInvocationException ex)
                {
                    throw ex.InnerException;
                }
            }
        }

        [Fact]
        public void PrintedPdf_SavedUnderItsTitleInProcessing()
        {
            var printed = FormFiles.MakeForm(Path.Combine(dir, "printed.pdf"), "Letter to Smith/Jones");

            Hand("NewPDFFile", printed);

            using (var pdf = PdfReader.Open(Path.Combine(Processing, "Letter to SmithJones.pdf"), PdfDocumentOpenMode.Import))
            {
                Assert.Equal("Letter to Smith/Jones", pdf.Info.Title);
            }
        }

        [Fact]
        public void SameTitleGetsANumber_UntitledIsNamedSolvoRo()
        {
            Hand("NewPDFFile", FormFiles.MakeForm(Path.Combine(dir, "a.pdf"), "Report"));
            Hand("NewPDFFile", FormFiles.MakeForm(Path.Combine(dir, "b.pdf"), "Report"));
            Hand("NewPDFFile", FormFiles.MakeForm(Path.Combine(dir, "c.pdf"), ""));

            Assert.Equal(new[] { "Report.pdf", "Report_1.pdf", "SolvoRo.pdf" }, Directory.GetFiles(Processing).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal));
        }

        [Fact]
        public void PrintedXps_SavedAsSolvoRoPdf()
        {
            var xps = Path.Combine(dir, "printed.xps");
            using (var zip = ZipFile.Open(xps, ZipArchiveMode.Create))
            using (var writer = new StreamWriter(zip.CreateEntry("Documents/1/Pages/1.fpage").Open()))
            {
                writer.Write("<FixedPage xmlns=\"http://schemas.microsoft.com/xps/2005/06\" Width=\"816\" Height=\"1056\" />");
            }

            Hand("NewXPSFile", xps);

            using (var pdf = PdfReader.Open(Path.Combine(Processing, "SolvoRo.pdf"), PdfDocumentOpenMode.Import))
            {
                Assert.Equal(1, pdf.PageCount);
            }
        }
    }
}
