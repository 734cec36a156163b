using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace LEAPForAcrobatSetup.Tests
{
    public class SetupTests : IDisposable
    {
        // Mono keeps HKLM in files under MONO_REGISTRY_PATH: this test's registry is a temp folder.
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "leapsetup-" + Guid.NewGuid().ToString("N"));

        public void Dispose() => Directory.Delete(_dir, true);

        private string Install(string name)
        {
            string path = Path.Combine(_dir, name);
            Directory.CreateDirectory(Path.Combine(path, "Javascripts"));
            Directory.CreateDirectory(Path.Combine(path, "plug_ins"));
            return path;
        }

        private static void Set(RegistryKey hklm, string key, string name, object value)
        {
            using (RegistryKey k = hklm.CreateSubKey(key))
            {
                if (name != null) k.SetValue(name, value);
                k.Flush();
            }
        }

        [Fact]
        public void CopiesPluginIntoEachInstallAndWritesExistingPolicyKeys()
        {
            string reader = Install("reader"), acrobat = Install("acrobat");
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(_dir, "registry"));
            RegistryKey hklm = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
            Set(hklm, @"SOFTWARE\Adobe\Acrobat Reader\DC\InstallPath", "", reader);
            Set(hklm, @"SOFTWARE\Adobe\Acrobat Reader\DC\Installer", "Is64BitProduct", 1);
            Set(hklm, @"SOFTWARE\Policies\Adobe\Acrobat Reader\DC", null, null);
            Set(hklm, @"SOFTWARE\Adobe\Adobe Acrobat\2017\InstallPath", "", acrobat);
            Set(hklm, @"SOFTWARE\Adobe\Adobe Acrobat\Settings", "x", "not an installation");

            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LEAPForAcrobatSetup.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(_dir, "registry");
            using (Process p = Process.Start(psi))
            {
                Assert.Equal("Success", p.StandardOutput.ReadToEnd().Trim());
                p.WaitForExit();
            }

            string baseDir = Path.GetDirectoryName(exe);
            Assert.Equal(File.ReadAllText(Path.Combine(baseDir, "x64", "LEAPCommunicator.api")), File.ReadAllText(Path.Combine(reader, "plug_ins", "LEAPCommunicator.api")));
            Assert.Equal(File.ReadAllText(Path.Combine(baseDir, "x86", "LEAPCommunicator.api")), File.ReadAllText(Path.Combine(acrobat, "plug_ins", "LEAPCommunicator.api")));
            foreach (string install in new[] { reader, acrobat })
            {
                Assert.True(File.Exists(Path.Combine(install, "Javascripts", "LEAP.js")));
                Assert.True(File.Exists(Path.Combine(install, "leappolicy.config")));
            }
            using (RegistryKey k = hklm.OpenSubKey(@"SOFTWARE\Policies\Adobe\Acrobat Reader\DC\FeatureLockDown\cProtectedModeConfigFiles"))
                Assert.Equal("leappolicy.config", k.GetValue("LEAPCommunicator.api"));
            Assert.Null(hklm.OpenSubKey(@"SOFTWARE\Policies\Adobe\Adobe Acrobat\2017"));
        }
    }
}
