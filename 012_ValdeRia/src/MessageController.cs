/*
 * Watches a request folder for XML files, turns each into an InboundMessage, prepares the named
 * PDF in the documents folder, opens it in a reader and answers with XML messages written to an
 * outbox folder. Requests already present at construction are handled first, in path order; after
 * that a FileSystemWatcher sends new ones down the same ProcessRequest path. Open, OpenAndUpdate
 * and Create requests may first merge data into the PDF, either locally from an XML file or
 * through a remote merge service. The InboundMessages list tracks each document still open: reader
 * file changes send Save messages, and a reader exit sends Close and drops the entry.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using PDFMergerLibrary;

namespace ValdeRia
{
    public class MessageController
    {
        private const string LTO_APP_PATH = @"/LTO/LTO.exe";

        private List<InboundMessage> InboundMessages { get; set; }

        // Requests, file changes and reader exits arrive on pool threads; every use of the list holds this lock.
        private readonly object inboundMessagesLock = new object();

        /// <summary>
        /// True once no document is tracked; Program polls this to decide when to exit, so it is
        /// already true right after construction if no request was accepted.
        /// </summary>
        public bool Finished { get { lock (inboundMessagesLock) return !InboundMessages.Any(); } }

        private string UserListFilePath => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), @"NordeDor\UserList.xml");

        private string _valdeRia_folder;
        /// <summary>
        /// Root of the inbox, outbox and documents folders. The setter drops one trailing double
        /// quote, so C:\Comm\" becomes C:\Comm\. If the stored value is empty, the getter rebuilds
        /// a per-user path from the last user id on every read.
        /// </summary>
        private string ValdeRia_Folder
        {
            get
            {
                if (!string.IsNullOrEmpty(_valdeRia_folder))
                {
                    return _valdeRia_folder;
                }

                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), $@"NordeDor\CDE\{NordeDorLastUserID}\ValdeRia\");
            }

            set
            {
                _valdeRia_folder = Regex.Replace(value, @"""$", "");
            }
        }

        private string InboxRequestFolderPath => Path.Combine(ValdeRia_Folder, "Leap2PDF");

        private string OutboxRequestFolderPath => Path.Combine(ValdeRia_Folder, "PDF2Leap");

        private string DocumentFolderPath => Path.Combine(ValdeRia_Folder, "Documents");

        private FileSystemWatcher UserListWatcher { get; set; }

        private FileSystemWatcher RequestWatcher { get; set; }

        /// <summary>
        /// Reads the user list file again each time it is used.
        /// </summary>
        private string NordeDorLastUserID => GetLastUserID();

        /// <summary>
        /// The folders must exist before the watcher is pointed at the inbox, and the list must
        /// exist before pending requests are processed, because ProcessRequest reads it and adds to
        /// it.
        /// </summary>
        public MessageController(string defaultCommPath)
        {
            ValdeRia_Folder = defaultCommPath;

            Console.WriteLine($"Default comm path: {ValdeRia_Folder}");

            if (!Directory.Exists(InboxRequestFolderPath))
            {
                Directory.CreateDirectory(InboxRequestFolderPath);
            }

            if (!Directory.Exists(OutboxRequestFolderPath))
            {
                Directory.CreateDirectory(OutboxRequestFolderPath);
            }

            if (!Directory.Exists(DocumentFolderPath))
            {
                Directory.CreateDirectory(DocumentFolderPath);
            }

            InboundMessages = new List<InboundMessage>();

            ProcessAllCurrentRequests();
            StartRequestWatcher();
        }

        /// <summary>
        /// Takes every file in the inbox, not only *.xml ones, sorted by path.
        /// </summary>
        private void ProcessAllCurrentRequests()
        {
            foreach (var file in Directory.EnumerateFiles(InboxRequestFolderPath).OrderBy(f => f))
            {
                ProcessRequest(file);
            }
        }

        /// <summary>
        /// Only Created events for *.xml names reach ProcessRequest.
        /// </summary>
        private void StartRequestWatcher()
        {
            RequestWatcher = new FileSystemWatcher(InboxRequestFolderPath);

            RequestWatcher.Created += RequestWatcher_Created;
            RequestWatcher.Filter = "*.xml";
            RequestWatcher.EnableRaisingEvents = true;
        }

        private void RequestWatcher_Created(object sender, FileSystemEventArgs e)
        {
            ProcessRequest(e.FullPath);
        }

        /// <summary>
        /// A request file is deleted only after it parses; a file that could not be loaded, or that
        /// an active message came from, stays in the inbox.
        /// </summary>
        private void ProcessRequest(string requestFilePath)
        {
            var message = ParseMessage(requestFilePath);
            if (message == null)
            {
                return;
            }

            File.Delete(requestFilePath);

            ProcessRequest(message);
        }

        /// <summary>
        /// Checks, in order, that the action opens a document, that the file is not already open,
        /// that both paths stay inside the documents folder, and, unless the PDF comes from the
        /// merge service, that the PDF exists. A failed check returns without writing a reply.
        /// </summary>
        private void ProcessRequest(InboundMessage message)
        {
            // Save, Close and None requests end here, and their request file has already been
            // deleted.
            if (new[] { Action.Open, Action.OpenAndUpdate, Action.Create }.All(a => a != message.Action))
            {
                return;
            }

            lock (inboundMessagesLock)
            {
                // A second request for a file name still in the list is ignored.
                if (InboundMessages.Any(m => m.FileName == message.FileName))
                {
                    return;
                }
            }

            // With a plugin name the PDF is produced by the merge service, so the local existence
            // checks below are skipped.
            bool isPluginGrab = !string.IsNullOrEmpty(message.PDFPluginName);

            var pdfFilePath = Path.Combine(DocumentFolderPath, message.FileName);
            var xmlFilePath = string.IsNullOrEmpty(message.Data) ? string.Empty : Path.Combine(DocumentFolderPath, message.Data);

            // Rejects names such as ..\other.pdf, or an absolute path, that resolve outside the
            // documents folder.
            if (!IsInsideFolder(DocumentFolderPath, pdfFilePath))
            {
                Console.Error.WriteLine($"PDF file {message.FileName} is outside the documents folder.");
                return;
            }

            if (!string.IsNullOrEmpty(xmlFilePath) && !IsInsideFolder(DocumentFolderPath, xmlFilePath))
            {
                Console.Error.WriteLine($"XML file {message.Data} is outside the documents folder.");
                return;
            }

            if (!isPluginGrab)
            {
                if (!File.Exists(pdfFilePath))
                {
                    Console.Error.WriteLine($"PDF file {message.FileName} not found.");
                    return;
                }

                if (!string.IsNullOrEmpty(xmlFilePath))
                {
                    // A missing data file is only logged; the request goes on, and the local merge
                    // below is skipped because File.Exists is false.
                    if (!File.Exists(xmlFilePath))
                    {
                        Console.Error.WriteLine($"XML file {message.Data} not found.");
                    }
                }
            }

            // Added before the merge and the launch so that a duplicate request arriving meanwhile
            // is refused; the early returns below remove it again.
            lock (inboundMessagesLock) InboundMessages.Add(message);

            if (message.Action == Action.OpenAndUpdate || message.Action == Action.Create)
            {
                if (isPluginGrab)
                {
                    Console.WriteLine("Calling PDF merge service");

                    string serviceURL = GetMergeServiceURL(message.RunMode);

                    if (serviceURL == null)
                    {
                        Console.Error.WriteLine($"No PDF merge service for run mode {message.RunMode}.");
                        ConstructErrorMessage(message, "PDF merge service not configured").Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));
                        lock (inboundMessagesLock) InboundMessages.Remove(message);
                        return;
                    }

                    using (var httpClient = new HttpClient())
                    {
                        // The request's token is forwarded to the service as a bearer token.
                        httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", message.LEAPAuthToken);

                        UriBuilder uri = new UriBuilder(serviceURL);
                        uri.Path = "api/MergePlugin";
                        uri.Query = $"matterId={message.MatterId}&pluginName={message.PDFPluginName}";

                        HttpResponseMessage response;

                        if (message.Action == Action.Create)
                        {
                            // The Query getter includes the leading '?' and the setter adds one,
                            // so it is cut off first: ?matterId=7&pluginName=P becomes
                            // matterId=7&pluginName=P&documentId=....
                            uri.Query = uri.Query.Substring(1) + $"&documentId={message.DocumentVersionId}";
                            // Create fetches a new PDF for the document version, while
                            // OpenAndUpdate posts the bytes of the current local PDF.
                            response = httpClient.GetAsync(uri.ToString()).Result;
                        }
                        else
                        {
                            HttpContent content = new ByteArrayContent(File.ReadAllBytes(pdfFilePath));
                            response = httpClient.PostAsync(uri.ToString(), content).Result;
                        }

                        if (!response.IsSuccessStatusCode)
                        {
                            Console.Error.WriteLine("PDF Merge service failed.");
                            Console.Error.WriteLine(response.ReasonPhrase);
                            ConstructErrorMessage(message, response.ReasonPhrase).Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));
                            lock (inboundMessagesLock) InboundMessages.Remove(message);
                            return;
                        }

                        // The response body replaces the local PDF, creating the file if it is
                        // absent.
                        using (FileStream fileStream = new FileStream(pdfFilePath, FileMode.Create, FileAccess.Write))
                        {
                            response.Content.CopyToAsync(fileStream).Wait();
                        }
                    }
                }
                else if (File.Exists(xmlFilePath))
                {
                    Console.WriteLine($"Merging PDF - {message.FileName}...");
                    // Merges the XML data into the PDF and writes the result over the same file.
                    PDFMerger.MergePDF(pdfFilePath, xmlFilePath, pdfFilePath);
                }
            }

            // The controller starts watching the file and then launches the reader; its events
            // arrive later on other threads.
            var process = new ProcessController(pdfFilePath);
            process.FileChanged += ProcessController_FileChanged;
            process.PDFReaderExited += ProcessController_PDFReaderExited;

            // Ready is written before the PID is known, so it carries none; the Save or Register
            // message below carries it.
            ConstructReadyMessage(message).Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));

            if (process.PDFReaderProcess != null)
            {
                message.ProcessID = process.PDFReaderProcess.Id;

                // With SaveAfterMerge set, the reply is Save instead of Register; both carry the
                // PID.
                if (message.SaveAfterMerge)
                {
                    Console.WriteLine($"{message.FileName} merged, sending Save message...");

                    ConstructSaveMessage(message).Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));
                }
                else
                {
                    Console.WriteLine($"{message.FileName} merged, sending Register message...");

                    ConstructRegisterMessage(message).Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));
                }
            }
            else
            {
                // With no reader process to track, no exit event will come, so the message is
                // closed and dropped at once.
                Console.WriteLine($"{message.FileName} merged. Acrobat not found, open PDF using default app. Sending Cancel message...");

                ConstructCloseMessage(message).Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));

                lock (inboundMessagesLock) InboundMessages.Remove(message);
            }
        }

        /// <summary>
        /// Compares full paths case-insensitively against the folder plus exactly one trailing
        /// separator, so C:\Docs\a.pdf passes but C:\DocsX\a.pdf and C:\Docs itself do not.
        /// </summary>
        private static bool IsInsideFolder(string folderPath, string filePath)
        {
            var baseFull = Path.GetFullPath(folderPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            var fullPath = Path.GetFullPath(filePath);

            return fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns the PDFMergeServiceURL of the first child of the config root whose RunMode child
        /// equals runMode. It returns null when no child matches or the match has no URL; a null
        /// runMode matches a child that lacks RunMode.
        /// </summary>
        private string GetMergeServiceURL(string runMode)
        {
            var runModeConfig = XElement.Load(Paths.DNSConfigPath).Elements()
                .Where(n => n.Element("RunMode")?.Value == runMode).FirstOrDefault();

            if (runModeConfig == null) return null;

            return runModeConfig.Element("PDFMergeServiceURL")?.Value;

        }

        private void DoDynamicMerge(InboundMessage message)
        {
            var jsonFilePath = Path.Combine(DocumentFolderPath, message.MatterId + ".json");

            if (!File.Exists(jsonFilePath))
            {
                Console.Error.WriteLine($"Matter JSON file not found: {jsonFilePath}");
                return;
            }

            string folderName = "2.Form B - Mortgage";

            string mergeFolder = DocumentFolderPath;

            Process.Start(new ProcessStartInfo
            {
                FileName = LTO_APP_PATH,
                Arguments = $"\"{jsonFilePath}\" \"{folderName}\" \"{mergeFolder}\"",
                UseShellExecute = false
            });
        }

        /// <summary>
        /// Raised by both the Exited and Disposed events of the reader; when the second one arrives
        /// the message has already been removed, so the lookup returns null and the handler stops.
        /// </summary>
        private void ProcessController_PDFReaderExited(string pdfFilePath, FileSystemWatcher watcher)
        {
            var message = GetInboundMessageByFileName(pdfFilePath);
            if (message == null)
            {
                return;
            }

            // Disposing the watcher stops further Save messages for the closed file.
            watcher.Dispose();

            Console.WriteLine($"Exiting reader for {Path.GetFileName(pdfFilePath)}, sending Close message...");

            ConstructCloseMessage(message).Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));

            lock (inboundMessagesLock) InboundMessages.Remove(message);
        }

        /// <summary>
        /// Each change event writes its own Save message, so a single save in the reader may yield
        /// several.
        /// </summary>
        private void ProcessController_FileChanged(object sender, FileSystemEventArgs e)
        {
            var message = GetInboundMessageByFileName(e.FullPath);
            if (message == null)
            {
                return;
            }

            Console.WriteLine($"File {message.FileName} changed, sending Save message...");

            ConstructSaveMessage(message).Save(Path.Combine(OutboxRequestFolderPath, ConstructMessageFileName()));
        }

        /// <summary>
        /// Matches on file name only, so a full path from a watcher or from the reader maps to the
        /// message for that document.
        /// </summary>
        private InboundMessage GetInboundMessageByFileName(string filename)
        {
            lock (inboundMessagesLock) return InboundMessages.FirstOrDefault(m => m.FileName == Path.GetFileName(filename));
        }

        /// <summary>
        /// Returns null for a request file that an active message came from, or one that cannot be
        /// loaded; any other document yields a message, with Action None if no known action is
        /// named.
        /// </summary>
        private InboundMessage ParseMessage(string requestFilePath)
        {
            lock (inboundMessagesLock)
            {
                if (InboundMessages.Select(m => m.RequestFileName).Any(m => m == Path.GetFileName(requestFilePath)))
                {
                    return null;
                }
            }

            XDocument requestXDoc = null;

            var retryCount = 0;

            // Loading can fail while the writer still holds the file, so it is tried up to 10
            // times with a one-second pause after each failure, about ten seconds in all.
            while (requestXDoc == null && retryCount < 10)
            {
                try
                {
                    requestXDoc = XDocument.Load(requestFilePath);
                }
                catch
                {
                    Console.WriteLine($"Failed reading {Path.GetFileName(requestFilePath)}, retrying...");

                    Thread.Sleep(1000);

                    retryCount++;
                }
            }

            if (requestXDoc == null)
            {
                Console.Error.WriteLine($"Failed reading {Path.GetFileName(requestFilePath)}. Skipping file...");

                return null;
            }

            var message = new InboundMessage();

            // Action names match case-sensitively; any other value, or no Action element, maps to
            // None.
            switch (requestXDoc.Root?.Element("Action")?.Value)
            {
                case "Open":
                    message.Action = Action.Open;
                    break;
                case "OpenAndUpdate":
                    message.Action = Action.OpenAndUpdate;
                    break;
                case "Create":
                    message.Action = Action.Create;
                    break;
                case "Save":
                    message.Action = Action.Save;
                    break;
                case "Close":
                    message.Action = Action.Close;
                    break;
                default:
                    message.Action = Action.None;
                    break;
            }

            // Parameters
            message.MatterId = requestXDoc.Root?.Element("MatterId")?.Value;
            message.CodeDocument = requestXDoc.Root?.Element("Code_Document")?.Value;
            message.FileName = requestXDoc.Root?.Element("File_Name")?.Value;
            message.Data = requestXDoc.Root?.Element("Data")?.Value;
            // CallBack keeps the whole element, tags included, so the Construct methods can parse
            // it and echo it back unchanged.
            message.CallBack = requestXDoc.Root?.Element("CallBack")?.ToString();
            // Only a case-insensitive "true" sets the flag; a missing element gives false.
            message.SaveAfterMerge = requestXDoc.Root?.Element("SaveAfterMerge")?.Value?.ToLower() == "true";
            message.RequestFileName = Path.GetFileName(requestFilePath);
            message.Dynamic = requestXDoc.Root?.Element("Dynamic")?.Value?.ToLower() == "true";
            message.DocumentVersionId = requestXDoc.Root?.Element("DocumentVersionId")?.Value;
            message.PDFPluginName = requestXDoc.Root?.Element("PDFPluginName")?.Value;
            message.LEAPAuthToken = requestXDoc.Root?.Element("LEAPAuthToken")?.Value;
            message.RunMode = requestXDoc.Root?.Element("RunMode")?.Value;
            return message;
        }

        /// <summary>
        /// Returns empty when the file cannot be loaded and null when it has no LastUserId; either
        /// one leaves an empty user segment in the fallback folder path.
        /// </summary>
        private string GetLastUserID()
        {
            var lastUserID = string.Empty;

            try
            {
                lastUserID = XDocument.Load(UserListFilePath).Root?.Element("LastUserId")?.Value;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }

            return lastUserID;
        }

        /// <summary>
        /// All reply messages share one layout: an Action, the request's identifiers and its
        /// CallBack element. Save and Register add the reader PID, and Error adds the reason.
        /// </summary>
        private static XDocument ConstructSaveMessage(InboundMessage originalMessage)
        {
            return new XDocument(
                new XElement("LEAP_Data",
                    new XElement("Action", "Save"),
                    new XElement("PID", originalMessage.ProcessID),
                    new XElement("MatterId", originalMessage.MatterId),
                    new XElement("Code_Document", originalMessage.CodeDocument),
                    new XElement("File_Name", originalMessage.FileName),
                    XElement.Parse(originalMessage.CallBack)));
        }

        private static XDocument ConstructRegisterMessage(InboundMessage originalMessage)
        {
            return new XDocument(
                new XElement("LEAP_Data",
                    new XElement("Action", "Register"),
                    new XElement("PID", originalMessage.ProcessID),
                    new XElement("MatterId", originalMessage.MatterId),
                    new XElement("Code_Document", originalMessage.CodeDocument),
                    new XElement("File_Name", originalMessage.FileName),
                    XElement.Parse(originalMessage.CallBack)));
        }

        private static XDocument ConstructCloseMessage(InboundMessage originalMessage)
        {
            return new XDocument(
                new XElement("LEAP_Data",
                    new XElement("Action", "Close"),
                    new XElement("MatterId", originalMessage.MatterId),
                    new XElement("Code_Document", originalMessage.CodeDocument),
                    new XElement("File_Name", originalMessage.FileName),
                    XElement.Parse(originalMessage.CallBack)));
        }

        private static XDocument ConstructReadyMessage(InboundMessage originalMessage)
        {
            return new XDocument(
                new XElement("LEAP_Data",
                    new XElement("Action", "Ready"),
                    new XElement("MatterId", originalMessage.MatterId),
                    new XElement("Code_Document", originalMessage.CodeDocument),
                    new XElement("File_Name", originalMessage.FileName),
                    XElement.Parse(originalMessage.CallBack)));
        }

        private static XDocument ConstructErrorMessage(InboundMessage originalMessage, string errorMessage)
        {
            return new XDocument(
                new XElement("LEAP_Data",
                    new XElement("Action", "Error"),
                    new XElement("ErrorMessage", errorMessage),
                    new XElement("MatterId", originalMessage.MatterId),
                    new XElement("Code_Document", originalMessage.CodeDocument),
                    new XElement("File_Name", originalMessage.FileName),
                    XElement.Parse(originalMessage.CallBack)));
        }

        /// <summary>
        /// Static, so names keep increasing across all controllers in the process; it starts at
        /// zero, so the first name is the clock value.
        /// </summary>
        private static readonly object messageNameLock = new object();
        private static long lastMessageStamp;

        private string ConstructMessageFileName()
        {
            // Names are millisecond timestamps so the receiver can order them; a name already given
            // out moves on by one, so messages in the same millisecond keep their order.
            lock (messageNameLock)
            {
                lastMessageStamp = Math.Max(long.Parse(DateTime.Now.ToString("yyyyMMddHHmmssfff")), lastMessageStamp + 1);
                return lastMessageStamp + ".xml";
            }
        }
    }
}
