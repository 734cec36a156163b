using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Xml.Linq;
using Xunit;

namespace LastInputInfo.Tests
{
    public class LastInputTests
    {
        [Fact]
        public void PrintsTheTimeOfTheDisplaysLastInput()
        {
            // A fresh X server that gets no input for 3 s: its last input is its start, about 3 s ago.
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LastInputInfo.exe");
            var psi = new ProcessStartInfo("xvfb-run", "-a sh -c \"sleep 3; mono '" + exe + "'\"") { UseShellExecute = false, RedirectStandardOutput = true };
            DateTime started = DateTime.Now;
            string output;
            using (Process p = Process.Start(psi))
            {
                output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
            }
            DateTime ended = DateTime.Now;

            XElement xml = XElement.Parse(output);
            DateTime local = DateTime.ParseExact((string)xml.Element("Local"), "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
            Assert.InRange(local, started.AddSeconds(-2), ended.AddSeconds(-2));
            Assert.Equal(local.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss"), (string)xml.Element("Utc"));
        }
    }
}
