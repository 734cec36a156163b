/*
 * Installs a plugin into each Acrobat and Acrobat Reader installation registered under HKLM. Main
 * opens the 32-bit and 64-bit registry views, and the lookup methods turn each product's version
 * subkeys into AcrobatInstallation records. InstallPlugin copies the JavaScript file, the native
 * plugin matching the install's bitness and the policy file from the program's own folder into
 * each install, then WritePolicyReg registers the policy file under that version's policy key.
 * Each record keeps the view it was read from, so it must be installed before Main disposes that
 * view. Any exception ends the whole run and is written to a log in the temp folder.
 */
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace LEAPForAcrobatSetup
{
    class Program
    {
        private const string CPluginName = "LEAPCommunicator.api";
        private const string JSPluginName = "LEAP.js";
        private const string PolicyDocumentName = "leappolicy.config";

        /// <summary>
        /// Both HKLM base keys, 32-bit first; Main fills this list and disposes each key.
        /// </summary>
        static List<RegistryKey> registryViews = new List<RegistryKey>();

        static void Main(string[] args)
        {
            try
            {
                // Querying both views reaches installs registered under either the redirected
                // 32-bit branch or the native 64-bit branch; on a 32-bit OS the 64-bit request
                // returns the 32-bit view, so those installs are handled twice, with the second
                // copies overwriting the first.
                registryViews.Add(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32));
                registryViews.Add(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64));

                foreach (RegistryKey regKey in registryViews)
                {
                    IEnumerable<AcrobatInstallation> acrobatInstallations = GetAcrobatInstallationsFromRegView(regKey);
                    
                    foreach (AcrobatInstallation acrobatInstallation in acrobatInstallations)
                    {
                        InstallPlugin(acrobatInstallation);
                    }
                    // Disposed only after every installation from this view is handled, because
                    // WritePolicyReg writes through the view stored in each record.
                    regKey.Dispose();
                }

                // Reached only when no step threw; otherwise nothing is printed and the log file
                // is the only record.
                Console.WriteLine("Success");
            }
            catch (Exception e)
            {
                // Overwrites any earlier log, so only the latest failure is kept; installs
                // completed before the exception stay in place.
                File.WriteAllText(Path.Combine(Path.GetTempPath(), "LEAPForAcrobatInstall.log"), "Message: " + e.Message + Environment.NewLine + "Stack Trace:" + e.StackTrace);
            }
        }

        /// <summary>
        /// Collects Acrobat installs first, then Reader installs, from one view.
        /// </summary>
        private static IEnumerable<AcrobatInstallation> GetAcrobatInstallationsFromRegView(RegistryKey regView)
        {
            List<AcrobatInstallation> acrobatInstallations = new List<AcrobatInstallation>();
            acrobatInstallations.AddRange(GetAcrobatInstallationsFromRegView(regView, @"SOFTWARE\Adobe\Adobe Acrobat"));
            acrobatInstallations.AddRange(GetAcrobatInstallationsFromRegView(regView, @"SOFTWARE\Adobe\Acrobat Reader"));

            return acrobatInstallations;
        }

        /// <summary>
        /// Treats every subkey of path as a version name and keeps only those that have an
        /// InstallPath subkey. For example, path SOFTWARE\Adobe\Acrobat Reader with a subkey DC
        /// yields a record whose folder is the default value of that path's DC\InstallPath key.
        /// Returns an empty list when path is absent.
        /// </summary>
        private static IEnumerable<AcrobatInstallation> GetAcrobatInstallationsFromRegView(RegistryKey regView, string path)
        {
            List<AcrobatInstallation> acrobatInstallations = new List<AcrobatInstallation>();

            using (RegistryKey acrobatKey = regView.OpenSubKey(path))
            {
                if (acrobatKey != null)
                {
                    string[] versions = acrobatKey.GetSubKeyNames();

                    foreach (string version in versions)
                    {
                        using (RegistryKey acroInstallPathKey = regView.OpenSubKey(path + "\\" + version + @"\InstallPath"))
                        {
                            if (acroInstallPathKey == null)
                            {
                                continue;
                            }

                            AcrobatInstallation acrobatInstallation = new AcrobatInstallation();
                            // The folder comes from the key's unnamed default value; a missing
                            // value leaves null, which the Directory.Exists check in InstallPlugin
                            // rejects.
                            acrobatInstallation.InstallationPath = acroInstallPathKey.GetValue("")?.ToString();
                            // Stays 32-bit unless the Installer subkey sets Is64BitProduct to 1; a
                            // missing value reads as 0.
                            acrobatInstallation.Is64Bit = false;
                            acrobatInstallation.Version = version;
                            acrobatInstallation.RegistryView = regView;

                            using (RegistryKey acroInstallerPathKey = regView.OpenSubKey(path + "\\" + version + @"\Installer"))
                            {
                                if (acroInstallerPathKey != null)
                                {
                                    acrobatInstallation.Is64Bit = (int)acroInstallerPathKey.GetValue("Is64BitProduct", 0) == 1;
                                }
                            }
                            acrobatInstallations.Add(acrobatInstallation);
                        }
                    }
                }
            }

            return acrobatInstallations;
        }

        private static void InstallPlugin(AcrobatInstallation acrobatInstallation)
        {
            // Skips installs whose registered folder no longer exists, so stale registry entries
            // don't stop the run.
            if (!Directory.Exists(acrobatInstallation.InstallationPath))
            {
                return;
            }

            string javascriptPath = Path.Combine(acrobatInstallation.InstallationPath, "Javascripts");
            string pluginPath = Path.Combine(acrobatInstallation.InstallationPath, "plug_ins");
            string baseDir = AppDomain.CurrentDomain.BaseDirectory;

            // The overwrite flag lets reruns replace earlier copies; the Javascripts and plug_ins
            // folders are not created here, so a missing one throws to the catch in Main.
            File.Copy(Path.Combine(baseDir, JSPluginName), Path.Combine(javascriptPath, JSPluginName), true);
            // The native plugin comes from the x64 or x86 subfolder next to the executable, chosen
            // by the install's bitness.
            File.Copy(Path.Combine(baseDir, acrobatInstallation.Is64Bit ? "x64" : "x86", CPluginName), Path.Combine(pluginPath, CPluginName), true);
            File.Copy(Path.Combine(baseDir, PolicyDocumentName), Path.Combine(acrobatInstallation.InstallationPath, PolicyDocumentName), true);

            WritePolicyReg(acrobatInstallation.RegistryView, acrobatInstallation.Version);
        }

        /// <summary>
        /// Only the version name is passed, so the value is written under both the Acrobat and the
        /// Reader policy branch for that version wherever they exist. Keys are opened writable, and
        /// a version key that doesn't already exist is skipped rather than created.
        /// </summary>
        private static void WritePolicyReg(RegistryKey registryView, string acrobatVersion)
        {
            using (RegistryKey policy = registryView.OpenSubKey(@"SOFTWARE\Policies\Adobe\Adobe Acrobat\" + acrobatVersion, true))
            {
                if (policy != null)
                {
                    // Creates FeatureLockDown\cProtectedModeConfigFiles if needed and maps the
                    // native plugin's file name to the policy file's name.
                    policy.CreateSubKey(@"FeatureLockDown", true).CreateSubKey("cProtectedModeConfigFiles", true)
                    .SetValue(CPluginName, PolicyDocumentName);
                }
            }

            using (RegistryKey policy = registryView.OpenSubKey(@"SOFTWARE\Policies\Adobe\Acrobat Reader\" + acrobatVersion, true))
            {
                if (policy != null)
                {
                    policy.CreateSubKey(@"FeatureLockDown", true).CreateSubKey("cProtectedModeConfigFiles", true)
                    .SetValue(CPluginName, PolicyDocumentName);
                }
            }
        }
    }
}
