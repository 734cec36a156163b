using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace InstallLauncher.Tests
{
    public class LauncherTests
    {
        [Fact]
        public void RunsTheSetupBesideItAndWaitsForIt()
        {
            // Mono keeps HKLM in files under MONO_REGISTRY_PATH: a temp registry with one Reader install.
            string dir = Path.Combine(Path.GetTempPath(), "leaplaunch-" + Guid.NewGuid().ToString("N"));
            string install = Path.Combine(dir, "reader");
            Directory.CreateDirectory(Path.Combine(install, "Javascripts"));
            Directory.CreateDirectory(Path.Combine(install, "plug_ins"));
            try
            {
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(dir, "registry"));
                using (RegistryKey k = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                    .CreateSubKey(@"SOFTWARE\Adobe\Acrobat Reader\DC\InstallPath"))
                {
                    k.SetValue("", install);
                    k.Flush();
                }

                string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallLauncher.exe");
                var psi = new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
                psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(dir, "registry");
                using (Process p = Process.Start(psi))
                {
                    string output = p.StandardOutput.ReadToEnd();
                    p.WaitForExit();
                    Assert.Equal(0, p.ExitCode);
                    Assert.Equal("Success", output.Trim());
                }
                Assert.True(File.Exists(Path.Combine(install, "plug_ins", "LEAPCommunicator.api")));
                Assert.True(File.Exists(Path.Combine(install, "Javascripts", "LEAP.js")));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
