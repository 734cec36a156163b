// Stand-in for Aspose.Cells, with only the members the parts call (007's LEAPWorkbook), over DocumentFormat.OpenXml.
// License.SetLicense stays a licence check: no file is a key, so it always throws, as the toolkit does for a
// missing licence, and nothing passes it.
using System;
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;

namespace Aspose.Cells
{
    public class License
    {
        public void SetLicense(string licenseName)
        {
            throw new InvalidOperationException($"The licence '{licenseName}' is not valid.");
        }
    }

    public enum SaveFormat { Auto = 0, Xlsx = 6, Xlsm = 7 }

    public enum ProtectionType { All, Contents, Objects, Scenarios, Structure, Windows, None }

    public class LoadOptions
    {
        public string Password { get; set; }
    }

    /// <summary>What a file is: an encrypted Office file is an OLE compound file instead of a zip package.</summary>
    public class FileFormatInfo
    {
        public bool IsEncrypted { get; internal set; }
    }

    public static class FileFormatUtil
    {
        public static FileFormatInfo DetectFileFormat(string fileName)
        {
            var head = new byte[4];
            using (var stream = File.OpenRead(fileName)) stream.Read(head, 0, 4);
            var ole = head[0] == 0xD0 && head[1] == 0xCF && head[2] == 0x11 && head[3] == 0xE0;
            return new FileFormatInfo { IsEncrypted = ole && Path.GetExtension(fileName).StartsWith(".xls", StringComparison.OrdinalIgnoreCase) && !fileName.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) };
        }
    }

    public class WorkbookSettings
    {
        /// <summary>Opening or saving with a password needs the encrypted file format, which this stand-in cannot write.</summary>
        public string Password { get; set; }
        public bool IsProtected { get; internal set; }
        public ProtectionType ProtectionType { get; internal set; } = ProtectionType.None;
    }

    /// <summary>An Excel workbook (.xlsx/.xlsm) held in memory.</summary>
    public class Workbook : IDisposable
    {
        private readonly MemoryStream data = new MemoryStream();

        public Workbook(string fileName) : this(fileName, null) { }

        public Workbook(string fileName, LoadOptions options)
        {
            if (!string.IsNullOrEmpty(options?.Password)) throw new NotSupportedException("Encrypted workbooks cannot be opened here.");
            var bytes = File.ReadAllBytes(fileName);
            data.Write(bytes, 0, bytes.Length);
            using (var document = SpreadsheetDocument.Open(data, false))
            {
                var protection = document.WorkbookPart?.Workbook?.WorkbookProtection;
                if (protection != null)
                {
                    Settings.IsProtected = true;
                    Settings.ProtectionType = protection.LockStructure?.Value == true ? ProtectionType.Structure : protection.LockWindows?.Value == true ? ProtectionType.Windows : ProtectionType.All;
                }
            }
        }

        public WorkbookSettings Settings { get; } = new WorkbookSettings();

        public void Save(string fileName) => Save(fileName, SaveFormat.Auto);

        /// <summary>Saves the workbook; Xlsx or Xlsm makes it a workbook without or with macros.</summary>
        public void Save(string fileName, SaveFormat format)
        {
            if (!string.IsNullOrEmpty(Settings.Password)) throw new NotSupportedException("Encrypted workbooks cannot be written here.");
            var copy = new MemoryStream();
            data.Position = 0;
            data.CopyTo(copy);
            if (format != SaveFormat.Auto)
            {
                using (var document = SpreadsheetDocument.Open(copy, true))
                    document.ChangeDocumentType(format == SaveFormat.Xlsm ? SpreadsheetDocumentType.MacroEnabledWorkbook : SpreadsheetDocumentType.Workbook);
            }
            File.WriteAllBytes(fileName, copy.ToArray());
        }

        public void Dispose() => data.Dispose();
    }
}
