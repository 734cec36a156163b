/*
 * Converts an incoming PDF or XPS file into a PDF at a generated target path, then deletes the
 * source. NewFile opens the source through WaitForFileStream, which retries while another process
 * holds the file. It then picks NewPDFFile or NewXPSFile by extension. Both get their destination
 * from GetTargetPath, which reads a one-time Config.xml beside the executable or else builds a
 * processing folder under a registry-configured root. ConstructSafePath then appends a numeric
 * suffix until the name is free. Every step logs through Log, whose buffer is written to disk when
 * NewFile finishes.
 */
using Aspose.Pdf;
using Microsoft.Win32;
using PdfSharp.Xps.XpsModel;
using System;
using System.Diagnostics;
using System.IO;
using System.Xml;
using System.Xml.Linq;

namespace NorvoRa.Application
{
    static class FileHandler
    {
        #region Methods
        public static void NewFile(string FilePath)
        {
            try
            {
                Log.LogEvent("New File: {0}", FilePath);

                // The Aspose license is applied before any document is opened, because NewPDFFile
                // and XPSConvert both load through Aspose.
                License license = new License();

                license.SetLicense("Aspose.Total.lic");

                license.Embedded = true;

                using (var fileStream = WaitForFileStream(FilePath))
                {
                    // The match is case-sensitive, so any extension other than exactly ".pdf" or
                    // ".xps" falls through with nothing converted.
                    switch (Path.GetExtension(FilePath))
                    {
                        case ".pdf":
                            Log.LogEvent("pdf found");
                            NewPDFFile(fileStream);
                            break;
                        case ".xps":
                            Log.LogEvent("xps found");
                            NewXPSFile(fileStream);
                            break;

                    }
                }
            }
            catch (Exception ex)
            {
                // Conversion failures are logged and swallowed here, so they never reach Main's
                // catch or set exit code 1.
                Log.LogEvent(ex.Message + Environment.NewLine + ex.StackTrace);
            }
            finally
            {
                // The using block has already closed the stream when this runs, which lets the
                // source be deleted; it runs on success and failure alike.
                Log.WriteLogToFile();

                File.Delete(FilePath);
            }
        }

        #region File create
        private static void NewPDFFile(FileStream FileStream)
        {
            using (Document doc = new Document(FileStream))
            {
                var Title = doc.Info.Title;

                Log.LogEvent("Title: {0}", Title);

                string targetPath;

                // A PDF with no Title in its metadata gets the default name from the parameterless
                // GetTargetPath.
                if (String.IsNullOrEmpty(Title))
                {
                    targetPath = GetTargetPath();
                }
                else
                {
                    targetPath = GetTargetPath(Title);
                }
                Log.LogEvent("Target path: {0}", targetPath);

                doc.Save(targetPath);
            }
        }

        private static void NewXPSFile(FileStream FileStream)
        {
            using (XPSConvert doc = new XPSConvert(FileStream))
            {
                Log.LogEvent("pdfDoc object created successfully");

                // XPS output always uses the default name, since no title is read from the XPS
                // document.
                string targetPath = GetTargetPath();
                Log.LogEvent("Target path: {0}", targetPath);

                doc.SaveDocument(targetPath);

                Log.LogEvent("File Saved.");
            }
        }
        #endregion

        #region File Path logic
        /// <summary>
        /// Supplies the default base name "SolvoRo" whenever no document title is available.
        /// </summary>
        private static String GetTargetPath()
        {
            return GetTargetPath("SolvoRo");
        }

        private static String GetTargetPath(String Title)
        {
            Title = Title.StripInvalidPathChars();

            string configPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config.xml");
            string targetPath;

            // When Config.xml exists, its TargetPath wins and Title is ignored; deleting the file
            // afterwards means it applies to one conversion only.
            if (File.Exists(configPath))
            {
                var readerSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                using (var reader = XmlReader.Create(configPath, readerSettings))
                {
                    // A missing TargetPath element throws NullReferenceException, which propagates
                    // to NewFile's catch.
                    targetPath = XElement.Load(reader).Element("TargetPath").Value;
                }
                File.Delete(configPath);
            }
            else
            {
                // A missing key makes GetValue return null and a missing value returns the ""
                // default; either way the root is empty and the folder becomes relative to the
                // current working directory.
                var LEAPHome = (Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "ElvoBexData", "") ?? "").ToString();

                var directory = Path.Combine(LEAPHome, @"SolvoRo\Processing\");
                System.IO.Directory.CreateDirectory(directory);
                // Title was already stripped of invalid file-name characters, so it cannot inject
                // extra path segments.
                targetPath = Path.Combine(directory, Title) + ".pdf";
            }

            return ConstructSafePath(targetPath);
        }

        private static string ConstructSafePath(string TargetPath)
        {
            var TargetFileName = Path.GetFileNameWithoutExtension(TargetPath);
            string ext = Path.GetExtension(TargetPath);
            string path = Path.GetDirectoryName(TargetPath);
                    
            // The second strip covers file names taken verbatim from Config.xml.
            TargetFileName = TargetFileName.StripInvalidPathChars();

            TargetPath = Path.Combine(path, string.Format("{0}{1}", TargetFileName, ext));

            // If "Report.pdf" exists, the loop tries "Report_1.pdf", then "Report_2.pdf", and
            // returns the first name that does not exist.
            int count = 1;

            while (File.Exists(TargetPath))
            {
                TargetPath = Path.Combine(path, string.Format("{0}_{1}{2}", TargetFileName, count, ext));
                count++;
            }

            return TargetPath;
        }

        #endregion

        /// <summary>
        /// Opens the file for read/write while allowing shared access, retrying once per second
        /// until the open succeeds.
        /// </summary>
        private static FileStream WaitForFileStream(string FilePath)
        {
            int Tries = 0;
            FileStream fileStream;
            while (true)
            {
                Tries++;
                try
                {
                    fileStream = new FileStream(FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite);
                }
                catch (Exception ex)
                {
                    Log.LogEvent("Attempt {0} - WaitForFileStream failed to get an exclusive lock.", Tries);

                    // The check follows the increment, so the IOException comes when attempt 301
                    // fails, after about 300 one-second waits (roughly five minutes).
                    if (Tries > 300)
                    {
                        Log.LogEvent("WaitForFileStream giving up after 300 tries");
                        throw new IOException(string.Format("Could not load file: {0}", FilePath), ex);
                    }


                    System.Threading.Thread.Sleep(1000);
                    continue;
                }

                break;
            }

            Log.LogEvent("WaitForFileStream returning after {0} tries", Tries);
            return fileStream;
        }
        #endregion
    }
}
