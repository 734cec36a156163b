using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Xml.Linq;
using Microsoft.Win32;
using PDFMergeService;
using TestFiles;
using Xunit;

namespace ValdeRia.Tests
{
    /// <summary>
    /// Runs the requests as Program.Main does once the licence check is behind it: a MessageController on the
    /// comm folder. The reader is the AcroRd32 stand-in, found through the Reader's App Paths registry value.
    /// </summary>
    public class MessageControllerTests : IDisposable
    {
        private const string ReaderKey = @"SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\AcroRd32.exe";
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "valderia-" + Guid.NewGuid().ToString("N"))).FullName;
        private string Documents => Directory.CreateDirectory(Path.Combine(dir, "Documents")).FullName;

        public MessageControllerTests()
        {
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\" + ReaderKey, "", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AcroRd32.exe"));
        }

        public void Dispose()
        {
            Registry.LocalMachine.DeleteSubKeyTree(ReaderKey, false);
            Directory.Delete(dir, true);
        }

        private void Request(string name, string action, string fileName, params XElement[] more)
        {
            Directory.CreateDirectory(Path.Combine(dir, "Leap2PDF"));
            new XElement("LEAP_Data", new XElement("Action", action), new XElement("MatterId", "1001"), new XElement("Code_Document", "D7"),
                new XElement("File_Name", fileName), new XElement("CallBack", new XElement("Id", name)), more).Save(Path.Combine(dir, "Leap2PDF", name + ".xml"));
        }

        private List<XElement> Replies => Directory.GetFiles(Path.Combine(dir, "PDF2Leap")).OrderBy(f => f).Select(f => XElement.Load(f)).ToList();

        private List<string> Actions(string callBack) => Replies.Where(r => r.Element("CallBack")?.Value == callBack).Select(r => r.Element("Action").Value).ToList();

        private static void WaitFor(Func<bool> done)
        {
            for (var i = 0; i < 300 && !done(); i++)
            {
                Thread.Sleep(100);
            }
        }

        [Fact]
        public void OpenAndUpdate_MergesDataOpensReaderAndReportsBack()
        {
            FormFiles.MakeForm(Path.Combine(Documents, "form.pdf"));
            FormFiles.MakeData(Path.Combine(Documents, "data.xml"));
            Request("r1", "OpenAndUpdate", "form.pdf", new XElement("Data", "data.xml"));

            var controller = new MessageController(dir);
            WaitFor(() => controller.Finished);

            Assert.True(controller.Finished);
            Assert.Equal("Jane Citizen", FormFiles.Value(Path.Combine(Documents, "form.pdf"), "Client.Name"));
            Assert.Empty(Directory.GetFiles(Path.Combine(dir, "Leap2PDF")));
            var actions = Actions("r1");
            Assert.Equal(new[] { "Ready", "Register", "Close" }, actions);
            Assert.All(Replies, r => Assert.Equal("form.pdf", r.Element("File_Name").Value));
        }

        [Fact]
        public void PluginRequests_GoToTheMergeServiceAndReportItsFailure()
        {
            var data = Directory.CreateDirectory(Path.Combine(dir, "service")).FullName;
            FormFiles.MakeForm(Path.Combine(Directory.CreateDirectory(Path.Combine(data, "documents")).FullName, "55.pdf"));
            FormFiles.MakeData(Path.Combine(Directory.CreateDirectory(Path.Combine(data, "TitlePlugin")).FullName, "1001.xml"), "Served Client");
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var service = new MergeService(port, data);
            service.Start();
            Paths.DNSConfigPath = Path.Combine(dir, "DNSConfig.xml");
            new XElement("DNSConfig", new XElement("Environment", new XElement("RunMode", "Test"), new XElement("PDFMergeServiceURL", service.Url))).Save(Paths.DNSConfigPath);
            XElement[] Plugin(string token) => new[] { new XElement("PDFPluginName", "TitlePlugin"), new XElement("DocumentVersionId", "55"), new XElement("LEAPAuthToken", token), new XElement("RunMode", "Test") };
            Request("a", "Create", "created.pdf", Plugin("token-1"));
            Request("b", "Create", "refused.pdf", Plugin(""));
            MessageController controller;
            try
            {
                controller = new MessageController(dir);
                WaitFor(() => controller.Finished);
            }
            finally
            {
                service.Stop();
            }

            Assert.True(controller.Finished);
            Assert.Equal("Served Client", FormFiles.Value(Path.Combine(Documents, "created.pdf"), "Client.Name"));
            Assert.Contains("Close", Actions("a"));
            var error = Replies.Single(r => r.Element("Action").Value == "Error");
            Assert.Equal("refused.pdf", error.Element("File_Name").Value);
            Assert.Equal("Unauthorized", error.Element("ErrorMessage").Value);
        }

        [Fact]
        public void PluginRequestForARunModeNotInTheConfig_IsAnsweredWithAnError()
        {
            Paths.DNSConfigPath = Path.Combine(dir, "DNSConfig.xml");
            new XElement("DNSConfig", new XElement("Environment", new XElement("RunMode", "Test"), new XElement("PDFMergeServiceURL", "http://127.0.0.1:1/"))).Save(Paths.DNSConfigPath);
            Request("a", "Create", "created.pdf", new XElement("PDFPluginName", "TitlePlugin"), new XElement("DocumentVersionId", "55"), new XElement("LEAPAuthToken", "token-1"), new XElement("RunMode", "Live"));

            var controller = new MessageController(dir);

            Assert.True(controller.Finished);
            Assert.Equal(new[] { "Error" }, Actions("a"));
        }

        [Fact]
        public void MissingDataFileOpensUnmerged_NameOutsideDocumentsIsRefused()
        {
            FormFiles.MakeForm(Path.Combine(Documents, "form.pdf"));
            File.WriteAllText(Path.Combine(dir, "secret.pdf"), "x");
            Request("r1", "OpenAndUpdate", "form.pdf", new XElement("Data", "missing.xml"));
            Request("r2", "Open", @"../secret.pdf");
            var errors = new StringWriter();
            var stderr = Console.Error;
            Console.SetError(errors);
            try
            {
                var controller = new MessageController(dir);
                WaitFor(() => controller.Finished);
            }
            finally
            {
                Console.SetError(stderr);
            }

            Assert.Contains("XML file missing.xml not found.", errors.ToString());
            Assert.Contains("is outside the documents folder", errors.ToString());
            Assert.Null(FormFiles.Value(Path.Combine(Documents, "form.pdf"), "MatterRef"));
            Assert.Contains("Close", Actions("r1"));
            Assert.Empty(Actions("r2"));
        }
    }
}
