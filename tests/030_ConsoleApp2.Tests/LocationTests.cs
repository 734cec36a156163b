using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace ConsoleApp2.Tests
{
    public class LocationTests
    {
        // The location stand-in reads the device's position from GEO_POSITION; none means no fix.
        private static string Run(string position)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleApp2.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            psi.EnvironmentVariables.Remove("GEO_POSITION");
            if (position != null)
                psi.EnvironmentVariables["GEO_POSITION"] = position;
            using (Process p = Process.Start(psi))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output.Trim();
            }
        }

        [Fact]
        public void PrintsThePositionOnceTheDeviceIsReadyElseTimesOut()
        {
            Assert.Equal("{ \"Result\":\"Success\",\"Location\":{ \"Latitude\":-33.8688,\"Longitude\":151.2093 } }", Run("-33.8688,151.2093"));

            var watch = Stopwatch.StartNew();
            Assert.Equal("{ \"Result\":\"Timed out\",\"Location\":{ \"Latitude\":0,\"Longitude\":0 } }", Run(null));
            Assert.InRange(watch.Elapsed.TotalSeconds, 3, 10);
        }
    }
}
