/*
 * Entry point that either converts a file or runs printer setup. An argument naming an existing
 * file goes straight to FileHandler without elevation. Anything else is treated as a setup switch,
 * and "-repair" is used when no argument is given. Setup switches need administrator rights, so a
 * non-elevated run relaunches itself elevated with the same argument and returns.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Principal;
using NorvoRa.PrinterInstall;

namespace NorvoRa.Application
{
    class Program
    {
        static void Main(string[] args)
        {
            Log.LogEvent("ProcessStarted");

            Debug.WriteLine("Start");

            string argument;
            if (args.Length > 0)
            {
                argument = args[0];
            }
            else
            {
                argument = "-repair";
            }

            try
            {
                // The file check comes first, so an existing file named like a switch, for example
                // "-install", is converted rather than installed.
                if (File.Exists(argument))
                {
                    FileHandler.NewFile(argument);
                    return;
                }
                else
                {
                    // Tests whether the current token's owner SID is the built-in Administrators
                    // group, which is how this code decides it is already elevated.
                    if (!WindowsIdentity.GetCurrent().Owner.IsWellKnown(WellKnownSidType.BuiltinAdministratorsSid))
                    {
                        SelfElevateApplication(argument);
                        return;
                    }

                    Setup setup = new Setup();

                    switch (argument)
                    {
                        case "-install":
                            setup.Install();
                            break;

                        case "-uninstall":
                            setup.Uninstall();
                            break;

                        case "-repair":
                            setup.Repair();
                            break;

                        default:
                            // An unknown switch ends in the catch below, which logs it and sets
                            // exit code 1.
                            throw new NotSupportedException(argument + " - is not supported");
                    }

                }

            }
            catch (Exception ex)
            {
                // Errors here are written to debug output and the log file, and the process exits with a failure code.
                Debug.WriteLine(ex.Message + Environment.NewLine + ex.StackTrace);
                Log.LogEvent(ex.Message + Environment.NewLine + ex.StackTrace);
                Log.WriteLogToFile();
                Environment.ExitCode = 1;
            }
        }

        private static void SelfElevateApplication(string argument)
        {
            var processStartInfo = new ProcessStartInfo();

            // Shell execute is required for the "runas" verb; in that mode the working directory
            // is where the executable named by FriendlyName is looked up.
            processStartInfo.UseShellExecute = true;
            processStartInfo.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory;
            processStartInfo.FileName = AppDomain.CurrentDomain.FriendlyName;
            processStartInfo.Arguments = argument;
            processStartInfo.WindowStyle = ProcessWindowStyle.Normal;
            processStartInfo.Verb = "runas";

            try
            {
                // This process does not wait for the elevated copy, so its own exit code does not
                // reflect the elevated run.
                Process.Start(processStartInfo);
            }
            catch
            {
                InstallLog.LogEvent("NorvoRa needs elevated privilges to install the printer");
                // If elevation fails or is declined, Process.Start throws; rethrowing sends the
                // error to Main's catch, which sets exit code 1.
                throw;
            }

        }

    }
}
