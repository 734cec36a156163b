/*
 * Builds LEAP_Data XML requests and hands them over as files: each public action assembles an
 * element tree, and SaveXML writes it into the Request subfolder under the path service's
 * Office2LEAPFolderPath, named by a unique timestamp. Only GetXmlValues waits for an answer. It
 * passes the saved name to ReadXmlResponse, which polls the Response subfolder for a file with
 * that same name, parses and deletes it. The XPath/Value pairs from that file are then returned as
 * a dictionary. The naming state is static, so every instance in the process shares one lock and
 * one last-used tick count.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    public class LeapRequestService : ILeapRequestService
    {
        /// <summary>
        /// Seven fractional-second digits match the 100 ns resolution of DateTime ticks, so each
        /// distinct tick produces a distinct name, which the bump-by-one step in SaveXML relies on.
        /// </summary>
        private const string FILE_FOLDER_DATE_STAMP_FORMAT = "yyyyMMddHHmmssfffffff";
        private const string RequestDirectory = "Request";
        private const string ResponseDirectory = "Response";
        private static readonly object _fileNameLock = new object();
        /// <summary>
        /// Ticks of the most recently issued file name; read and written only inside the lock on
        /// _fileNameLock.
        /// </summary>
        private static long _lastFileNameTicks;

        /// <summary>
        /// Supplies Office2LEAPFolderPath, under which the Request and Response folders are
        /// expected to already exist; nothing in this class creates them.
        /// </summary>
        private readonly ILeapPathService _leapPathService;
        private readonly ILogger _logger;

        public LeapRequestService(ILeapPathService leapPathService)
        {
            _logger = LoggerFactory.Create<LeapRequestService>();
            _leapPathService = leapPathService;
        }

        /// <summary>
        /// Values are interpolated into markup and then parsed, so they are not escaped: a matterId
        /// or documentId containing '&lt;' or '&amp;' makes Parse throw XmlException. Enum.GetName
        /// puts the member name itself into Action, e.g. "Open_Document".
        /// </summary>
        public XElement CreateBaseXML(int pid, RequestType requestType, string matterId, string documentId)
        {
            XElement xml = XElement.Parse($@"<LEAP_Data>
                                <PID>{pid}</PID>
                                <Action>{Enum.GetName(typeof(RequestType), requestType)}</Action>
                                <MatterId>{matterId}</MatterId>	
                                <DocumentId>{documentId}</DocumentId>	
                            </LEAP_Data>");
            return xml;
        }

        public void OpenDocument(int processId, string matterId, string documentId, string codeDocument)
        {
            XElement xml = CreateBaseXML(processId, RequestType.Open_Document, matterId, documentId);

            SaveXML(xml);
        }

        public void CreateDocument(int processId, string matterId, CreateDocumentRequest request)
        {
            var xml = CreateDocumentWithBodyXml(processId, matterId, request.PrecedentId, request.PromptId, request.Body, request.RenmeNiaAddInData);

            SaveXML(xml);
        }

        /// <summary>
        /// Unlike CreateBaseXML, this uses XElement constructors, which escape the body text, and
        /// Action is the literal "CreateDocument" rather than a RequestType name.
        /// </summary>
        private XElement CreateDocumentWithBodyXml(int pid, string matterId, string precedentId, string promptId, string body, string renmeNiaAddInData)
        {
            XElement xml = new XElement("LEAP_Data");
            xml.Add(new XElement("PID", pid));
            xml.Add(new XElement("Action", "CreateDocument"));
            xml.Add(new XElement("MatterId", matterId));
            xml.Add(new XElement("PrecedentId", precedentId));
            xml.Add(new XElement("PromptId", promptId));
            xml.Add(new XElement("Body", body));
            // Null, empty and whitespace-only add-in data all leave the RenmeNiaAddInData element
            // out entirely.
            if (!string.IsNullOrWhiteSpace(renmeNiaAddInData))
            {
                xml.Add(new XElement("RenmeNiaAddInData", renmeNiaAddInData));
            }
            return xml;
        }

        public void PreviewDocument(int processId, string matterId, string documentId, string documentName, RenmeNiaWindow window)
        {
            XElement xml = CreateBaseXML(processId, RequestType.Preview_Document, matterId, documentId);

            string xmlWindow = $@"<OfficeWindow>
                                <Top>{window.Top}</Top>
                                <Left>{window.Left}</Left>
                                <Bottom>{window.Bottom}</Bottom>	
                                <Right>{window.Right}</Right>	
                            </OfficeWindow>";

            XElement xmlWindowElement = XElement.Parse(xmlWindow);
            XElement xmlDocumentNameElement = new XElement("DocumentName", documentName);

            // Resulting order under LEAP_Data is PID, Action, MatterId, DocumentId, DocumentName,
            // OfficeWindow.
            xml.Add(xmlDocumentNameElement);
            xml.Add(xmlWindowElement);

            SaveXML(xml);
        }

        /// <summary>
        /// Blocks the calling thread until a reply is parsed or about 16 seconds pass, and returns
        /// an empty dictionary when none arrives. This request carries no PID element.
        /// </summary>
        public Dictionary<string, string> GetXmlValues(string entity, string modifier, string recordId, List<string> xpaths)
        {
            XElement xml = XElement.Parse($@"
            <LEAP_Data>
                <Action>{Enum.GetName(typeof(RequestType), RequestType.Get_XML_Elements)}</Action>
                <Entity>{entity}</Entity>
                <Modifier>{modifier}</Modifier>
                <RecordId>{recordId}</RecordId>
                <Elements/>
            </LEAP_Data>");

            // The template leaves Elements empty so each XPath is added through XElement, which
            // escapes it, rather than through the interpolated string.
            XElement root = xml.Element("Elements");

            foreach (string path in xpaths)
            {
                XElement element = new XElement("Element",
                    new XElement("XPath", path));
                root.Add(element);
            }

            string requestFileName = SaveXML(xml);

            Dictionary<string, string> values = new Dictionary<string, string>();

            XElement request = ReadXmlResponse(requestFileName);

            if (request != null)
            {
                foreach (XElement item in request.Elements("Elements").Elements())
                {
                    // Throws if a reply item lacks an XPath or Value child, and Dictionary.Add
                    // throws ArgumentException if the reply repeats an XPath.
                    values.Add(item.Element("XPath").Value, item.Element("Value").Value);
                }
            }

            return values;
        }

        private XElement CreateStandardXml(int processId, ITalveRexumentInfo documentInfo, RequestType requestType)
        {
            XElement xml = new XElement("LEAP_Data");
            xml.Add(new XElement("PID", processId));
            xml.Add(new XElement("Action", Enum.GetName(typeof(RequestType), requestType)));
            xml.Add(new XElement("Code_Document", documentInfo.CodeUnique));
            // Requires documentInfo.WordDocument to be non-null, since its FullName is read
            // directly.
            xml.Add(new XElement("Current_Path", documentInfo.WordDocument.FullName));
            xml.Add(new XElement("Name", documentInfo.Name));
            xml.Add(new XElement("MatterId", documentInfo.MatterId));
            xml.Add(new XElement("FolderId", documentInfo.FolderId));

            return xml;
        }

        public void AutoSaveDocument(int processId, ITalveRexumentInfo documentInfo, string savedCopyPath)
        {
            XElement xml = CreateStandardXml(processId, documentInfo, RequestType.Document_AutoSave);

            // Appended after the standard fields, so the order is standard fields,
            // Saved_Copy_Path, DefaultTable, then the optional callback element.
            xml.Add(new XElement("Saved_Copy_Path", savedCopyPath));
            AddDefaultTable(xml, documentInfo);
            if (documentInfo.CallBack != null)
            {
                xml.Add(documentInfo.CallBack);
            }
            // Logged before saving, so the debug entry appears even when the save then fails.
            _logger.AddXML(xml).Debug("Saving AutoSave xml");
            SaveXML(xml);
        }

        private void AddDefaultTable(XElement xml, ITalveRexumentInfo documentInfo)
        {
            // With DefaultTableId 12 and DefaultTableOrder 3 this gives "12;3"; a
            // DefaultPersonInstance of "2" extends it to "12;3;2". A null table id interpolates as
            // empty, giving ";3".
            var defaultTable = $"{documentInfo.DefaultTableId};{documentInfo.DefaultTableOrder}";
            if (!string.IsNullOrEmpty(documentInfo.DefaultPersonInstance))
            {
                defaultTable = $"{defaultTable};{documentInfo.DefaultPersonInstance}";
            }
            xml.Add(new XElement("DefaultTable", defaultTable));
        }

        private XElement ReadXmlResponse(string requestFileName)
        {
            XElement response = null;

            // The reply is looked up by the exact name SaveXML returned, plus ".xml", in the
            // Response folder.
            var responsePath = Path.Combine(_leapPathService.Office2LEAPFolderPath, ResponseDirectory, $"{requestFileName}.xml");
            
           // 80 attempts with a 200 ms sleep before each check, so the wait is at most about 16
           // seconds and a reply is never read sooner than 200 ms. The method returns null on
           // timeout.
           for(var i = 0; i < 80; i++)
            {
                Thread.Sleep(200);
                if (File.Exists(responsePath))
                {
                    try
                    {
                        response = XElement.Parse(File.ReadAllText(responsePath));
                        // Deleting only after a successful parse leaves an unreadable file in
                        // place for the next attempt.
                        DeleteFile(responsePath);
                    }
                    // To catch situations where the file exists but you aren't able to read it because it is still
                    // being written.
                    catch (IOException iOException)
                    {
                        _logger.Error(iOException);
                        // A failed read still uses up one of the 80 attempts.
                        continue;
                    }
                    catch (XmlException xmlException)
                    {
                        _logger.Error(xmlException);
                        continue;
                    }
                    // Reached only after the file parsed, ending the polling early.
                    break;
                }
            }
            return response;
        }

        private void DeleteFile(string filePath)
        {
            try
            {
                // Failures are logged and swallowed, so a reply that cannot be deleted does not
                // discard the parsed response.
                File.Delete(filePath);
            }
            catch (Exception e)
            {
                _logger.Error(e);
            }
        }

        public void RequestLeapAuthToken(int processId)
        {
            // Exceptions from building or saving are logged and swallowed here, so the caller gets
            // no signal, whereas the other public methods let SaveXML failures propagate.
            try
            {
                XElement xml = new XElement("LEAP_Data");
                xml.Add(new XElement("PID", processId));
                xml.Add(new XElement("Action", "LeapAuth_Token"));
                SaveXML(xml);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }

        private string SaveXML(XElement xml)
        {
            // The request name is a timestamp down to ten-millionths of a second; the reply file
            // is expected under the same name in the Response folder. A save within the same tick
            // as the previous one takes the next tick, so names stay distinct.
            string filename;
            // The lock makes reading and updating _lastFileNameTicks atomic across threads. It
            // guards only against collisions within this process, and the file write happens after
            // it is released.
            lock (_fileNameLock)
            {
                var now = DateTime.Now;
                // If the previous name used tick T and the clock now reads T or earlier, this name
                // takes T+1, keeping names strictly increasing.
                if (now.Ticks <= _lastFileNameTicks)
                {
                    now = new DateTime(_lastFileNameTicks + 1, now.Kind);
                }
                _lastFileNameTicks = now.Ticks;
                filename = $"{"DocToLeap"}_{now.ToString(FILE_FOLDER_DATE_STAMP_FORMAT)}";
            }
            var requestPath = Path.Combine(_leapPathService.Office2LEAPFolderPath, RequestDirectory, $"{filename}.xml");
            // XElement.Save to a path creates the file or overwrites one of the same name.
            xml.Save(requestPath);
            // Returned without the extension so ReadXmlResponse can reuse it for the Response
            // file.
            return filename;
        }
    }
}
