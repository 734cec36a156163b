/*
 * Hands an open-attachment request to a running Acrobat or Reader by writing it as JSON to a file
 * in the given folder, named after that process's id. If no Acrobat or Acrord32 process is
 * running, Acrobat is started from the path in the registry's acrobat open command.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Xml.Linq;
using Microsoft.Win32;
using Newtonsoft.Json;
using ElriZa.Services.Logging;

namespace ElriZa.Services.Communication
{
    public class JSONtoLeap
    {
        private readonly ILogger _logger;

        public JSONtoLeap()
        {
            _logger = LoggerFactory.Create<JSONtoLeap>();
        }

        public bool SendOpenAttachmentPDFRequest(string documentId, string attachmentDocumentId, string matterId, string filePath, string fileName, bool billable, string requestPath, XElement matterXML)
        {
            try
            {
                // TimeTrackerStarted is true only when the matter XML holds
                // Financial/TimeRecordedMatter with text equal to true in any case; a null XML or
                // a missing element gives false.
                var timeTrackerStarted = matterXML?.Element("Financial")?.Element("TimeRecordedMatter")?.Value;
                var dataToSerialize = new
                {
                    DocumentType = "OpenAttachment",
                    TalveRexumentID = documentId,
                    LeapAttachmentDocumentID = attachmentDocumentId,
                    MatterId = matterId,
                    FilePath = filePath,
                    FileName = fileName,
                    Billable = billable,
                    TimeTrackerStarted = timeTrackerStarted?.ToLower() == "true"
                };

                var process = GetAcrobatProcess();
                // Returns true only when a process was found or started and the file was written.
                // A missing Acrobat install throws inside GetAcrobatProcess and lands in the
                // catch, giving false.
                if (process != null)
                {
                    requestPath = Path.Combine(requestPath, GetFilename(process.Id));
                    File.WriteAllText(requestPath, JsonConvert.SerializeObject(dataToSerialize));
                    return true;
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
            }

            return false;
        }

        /// <summary>
        /// Milliseconds since the system started, used only for the file name suffix.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("kernel32")]
        private static extern ulong GetTickCount64();

        private Process GetAcrobatProcess()
        {
            Process prs;
            // Only the first process of each name is checked; if it has exited, the search moves
            // on to the next step.
            Process[] processList = Process.GetProcessesByName("Acrobat");
            if (processList.Length >= 1)
            {
                prs = processList[0];
                if (!prs.HasExited)
                    return prs;
            }

            processList = Process.GetProcessesByName("Acrord32");
            if (processList.Length >= 1)
            {
                prs = processList[0];
                if (!prs.HasExited)
                    return prs;
            }

            string adobeReaderPath = GetAcrobatPath();
            if(string.IsNullOrEmpty(adobeReaderPath))
            {
                throw new Exception("Acrobat is not installed");
            }
            prs = Process.Start(adobeReaderPath);

            return prs;
        }

        private string GetAcrobatPath()
        {
            try
            {
                RegistryKey acrobatKey = Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("Classes").OpenSubKey("acrobat").OpenSubKey("shell").OpenSubKey("open").OpenSubKey("command");
                var value = acrobatKey.GetValue("").ToString();
                // Takes the text inside the first pair of quotes: "C:\A\Acrobat.exe" "%1" yields
                // C:\A\Acrobat.exe. A missing key or an unquoted value throws, which yields an
                // empty string.
                var path = value.Split('"')[1];
                return path;
            }
            catch (Exception ex)
            {
                _logger.Error(ex, null);
                return string.Empty;
            }
    }

    private string GetFilename(int processId)
        {
            // The remainder is 0 to 999. Three-digit values stay as they are and shorter ones are
            // zero-padded, so 7 becomes 007 and 42 becomes 042.
            string ticks = (GetTickCount64() % 1000).ToString();
            if (ticks.Length > 2)
                ticks = ticks.Substring(0, 3);
            else
                ticks = ticks.PadLeft(3, '0');

            // For process id 4120 and remainder 7, the name is 4120_ followed by the 14-digit
            // local time and 007.json.
            string name = processId.ToString() + "_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ticks + ".json";
            return name;
        }
    }
}
