/*
 * Describes one Acrobat or Reader install found in the registry, plus the hive view it came from.
 */
using Microsoft.Win32;
using System;

namespace LEAPForAcrobatSetup
{
    class AcrobatInstallation
    {
        public string InstallationPath { get; set; }
        public string Version { get; set; }
        public bool Is64Bit { get; set; }
        public RegistryKey RegistryView { get; set; }
    }
}
