/*
 * Runs the setup executable beside the launcher and waits until it exits.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace InstallLauncher
{
    class Program
    {
        static void Main(string[] args)
        {
            // Base directory, not working directory, locates it.
            Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LEAPForAcrobatSetup.exe")).WaitForExit();
        }
    }
}
