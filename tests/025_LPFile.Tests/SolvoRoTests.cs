using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using Xunit;

namespace LPFile.Tests
{
    /// <summary>
    /// The service as mono-service hosts it: SolvoRo built, watching the folder that the printer set-up (038)
    /// registers as SolvoRoPath. The program it starts sits at its fixed install path; under MONO_IOMAP=all
    /// (as .ci/run sets) that is /Program Files/RenmeNia/NorvoRa/NorvoRa.exe, where a recorder stands in for
    /// the test and the file found there before is put back after.
    /// </summary>
    public class SolvoRoTests : IDisposable
    {
        private const string Program = "/Program Files/RenmeNia/NorvoRa/NorvoRa.exe";
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "lpfile-" + Guid.NewGuid().ToString("N"))).FullName;
        private readonly string aside;

        public SolvoRoTests()
        {
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\LEAP Legal Software", "SolvoRoPath", Directory.CreateDirectory(Path.Combine(dir, "watch")).FullName);
            Directory.CreateDirectory(Path.GetDirectoryName(Program));
            if (File.Exists(Program))
            {
                aside = Path.Combine(dir, "NorvoRa.exe");
                File.Move(Program, aside);
            }

            File.WriteAllText(Program, "#!/bin/sh\necho \"$@\" > \"" + Path.Combine(dir, "started.txt") + "\"\n");
            Process.Start("chmod", "+x \"" + Program + "\"").WaitForExit();
        }

        public void Dispose()
        {
            File.Delete(Program);
            if (aside != null)
            {
                File.Move(aside, Program);
            }
            else
            {
                Directory.Delete(Path.GetDirectoryName(Program));
            }

            Registry.LocalMachine.OpenSubKey(@"SOFTWARE\LEAP Legal Software", true)?.DeleteValue("SolvoRoPath", false);
            Directory.Delete(dir, true);
        }

        [Fact]
        public void NewFileInTheRegisteredFolder_StartsNorvoRaWithItsPath()
        {
            using (new SolvoRo())
            {
                var printed = Path.Combine(dir, "watch", "SolvoRo.pdf");
                File.WriteAllText(printed, "%PDF-1.4");
                var started = Path.Combine(dir, "started.txt");
                for (var i = 0; i < 100 && !File.Exists(started); i++)
                {
                    Thread.Sleep(100);
                }

                Assert.Equal(printed, File.ReadAllText(started).Trim());
            }
        }
    }
}
