using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using Xunit;

namespace LEAPMessenger.Tests
{
    public class MessengerTests : IDisposable
    {
        private readonly DesktopInstall _desktop = new DesktopInstall();
        private static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LEAPMessenger.exe");

        public void Dispose() => _desktop.Dispose();

        private static string Link(string json) => "--url=leap:" + Convert.ToBase64String(Encoding.UTF8.GetBytes(json));

        [Fact]
        public void Links_BecomeRequestsForTheDesktopProgram_WhichIsStarted()
        {
            _desktop.Run(Exe, Link("{\"action\":\"Open_Documents\",\"matterId\":\"M-17\",\"documentId\":\"D-42\",\"docName\":\"Letter\"}"));
            _desktop.Run(Exe, Link("{\"action\":\"Call\",\"matterId\":\"M-17\",\"phoneNumber\":\"+61 2 5550 1234\",\"name\":\"Jo\"}"));

            var requests = _desktop.Requests();
            Assert.Equal(2, requests.Length);
            Assert.Equal("<LEAP_Data><Action>Open_Documents</Action><MatterId>M-17</MatterId><Documents><Document>D-42</Document></Documents></LEAP_Data>",
                requests[0].ToString(SaveOptions.DisableFormatting));
            Assert.Equal("<LEAP_Data><Action>Call</Action><MatterId>M-17</MatterId><PhoneNumber>+61 2 5550 1234</PhoneNumber></LEAP_Data>",
                requests[1].ToString(SaveOptions.DisableFormatting));
            Assert.Equal(2, File.ReadAllLines(_desktop.LaunchedFile).Count(l => l.EndsWith("NordeDor.exe")));
        }

        [Fact]
        public void ABadLink_WritesNoRequest()
        {
            _desktop.Run(Exe, Link("{\"action\":\"open_matter\",\"matterId\":\"M-17\"}") + " --url=leap:not*base64 other-argument");

            Assert.Empty(_desktop.Requests());
            Assert.False(File.Exists(_desktop.LaunchedFile));
        }
    }
}
