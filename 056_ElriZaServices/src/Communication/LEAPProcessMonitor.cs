/*
 * Delivers a file request to a separate monitor process. The request is serialized to JSON and,
 * when a LEAPProcMonitor named pipe exists, written to that pipe. Otherwise the monitor executable
 * is started with the JSON, passed through Base64Encode, as its command-line argument. No errors
 * are caught here, so pipe timeouts and start failures reach the caller.
 */
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using System.Text;
using ElriZa.Services.Logging;
using ElriZa.Utilities.Extensions;

namespace ElriZa.Services.Communication
{
    public class LEAPProcessMonitor
    {
        private const string PROCESS_NAME = "LEAPProcMonitor";

        private const string PROCESS_FILE_NAME = "LEAPProcMon.exe";

        private const char END_OF_TEXT_CHAR = (char)3;
        
        private readonly ILogger _logger;

        private string _leapProcessMonitorPath;
       
        public LEAPProcessMonitor(string leapProcessMonitorPath)
        {
            _logger = LoggerFactory.Create<LEAPProcessMonitor>();
            _leapProcessMonitorPath = leapProcessMonitorPath;

            // The stored path is the given folder with LEAPProcMon.exe appended, replacing the
            // plain folder set just above.
            _leapProcessMonitorPath = Path.Combine(leapProcessMonitorPath, PROCESS_FILE_NAME);
        }

        public void SendRequest(string filePath, string fileName, string matterId, string documentId, bool billable)
        {
            var fileInfo = new
            {
                FilePath = filePath,
                FileName = fileName,
                MatterId = matterId,
                DocumentId = documentId,
                RequestType = string.Empty,
                Billable = billable,
            };
            String fileInfoJsonData = JsonConvert.SerializeObject(fileInfo);

            // Lists names in the local pipe namespace matching LEAPProcMonitor, to tell whether
            // the monitor is already listening.
            string[] paths = Directory.GetFiles(@"\\.\pipe\", PROCESS_NAME);

            if (paths.Length == 1)
            {
                using (NamedPipeClientStream pipeStream = new NamedPipeClientStream(".", PROCESS_NAME, PipeDirection.Out, PipeOptions.Asynchronous))
                {
                    // Waits up to 5000 ms for the server and throws TimeoutException if it does
                    // not connect.
                    pipeStream.Connect(5000);

                    // Character code 3 marks where the message ends; the bytes use the system
                    // default encoding.
                    byte[] b = Encoding.Default.GetBytes(fileInfoJsonData + END_OF_TEXT_CHAR);
                    pipeStream.Write(b, 0, b.Length);
                    pipeStream.Flush();
                    pipeStream.Dispose();
                }
                _logger.Debug("SendRequest : sent data to named pipe LEAPProcMonitor");
            }
            else
            {
                string fileInfoBase64 = fileInfoJsonData.Base64Encode();
                ProcessStartInfo info = new ProcessStartInfo()
                {
                    FileName = _leapProcessMonitorPath,
                    Arguments = fileInfoBase64,
                    UseShellExecute = false,
                    CreateNoWindow = true
                };
                Process proc = new Process();
                proc.StartInfo = info;
                proc.Start();
                _logger.Info($"SendRequest : started {_leapProcessMonitorPath} - {proc.Id}");
            }
        }
    }
}
