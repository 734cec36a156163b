/*
 * Opens one PDF in a reader and reports what happens to it. A FileSystemWatcher on that single
 * file raises FileChanged for changes and for renames onto its name, and PDFReaderExited fires
 * when the launched reader process exits or is disposed. The constructor starts the watcher before
 * the reader so that an early change is caught. The program is chosen from the registry paths
 * first, then the shell's default program for .pdf, then the file itself; PDFReaderProcess stays
 * null when no process can be tracked.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace ValdeRia
{
    public class ProcessController
    {
        public event FileSystemEventHandler FileChanged;

        public delegate void ProcessExited(string pdfFilePath, FileSystemWatcher watcher);

        public event ProcessExited PDFReaderExited;

        /// <summary>
        /// Read once per process: the command line of the registry open verb, from which
        /// StartProcess takes the program path.
        /// </summary>
        private static string ADOBE_PRO_APP_PATH = Registry.LocalMachine?.OpenSubKey("Software")?.OpenSubKey("Classes")?.OpenSubKey("acrobat")?.OpenSubKey("shell")?.OpenSubKey("open")?.OpenSubKey("command")?.GetValue(null)?.ToString();

        private static string ADOBE_READER_APP_PATH =
            Registry.LocalMachine?.OpenSubKey("Software")?.OpenSubKey("Microsoft")?.OpenSubKey("Windows")?.OpenSubKey("CurrentVersion")?.OpenSubKey("App Paths")?.OpenSubKey("AcroRd32.exe")?.GetValue(null)?.ToString();

        private string PDFFilePath { get; set; }

        private FileSystemWatcher PDFFileWatcher { get; set; }

        public Process PDFReaderProcess { get; set; }

        public ProcessController(string pdfFilePath)
        {
            PDFFilePath = pdfFilePath;

            StartWatcher(PDFFilePath);
            StartProcess(PDFFilePath);
        }

        /// <summary>
        /// Writes bProtectedMode as 0 or 1 only when the per-user key already exists; a missing key
        /// is left alone.
        /// </summary>
        private void SetReaderProtectedMode(bool value)
        {
            RegistryKey adobeKey = Registry.CurrentUser?.OpenSubKey("Software")?.OpenSubKey("Adobe")?.OpenSubKey("Acrobat Reader")?.OpenSubKey("DC")?.OpenSubKey("Privileged", true);

            adobeKey?.SetValue("bProtectedMode", value ? 1 : 0);
        }

        private void StartProcess(string pdfFilePath)
        {
            SetReaderProtectedMode(false);

            var pdfFileName = Path.GetFileName(pdfFilePath);

            var startInfo = new ProcessStartInfo();

            string acroPath = string.Empty;

            if (!string.IsNullOrEmpty(ADOBE_PRO_APP_PATH))
            {
                // Takes the first quoted run of the command, quotes included: "C:\A\x.exe" "%1"
                // gives "C:\A\x.exe".
                acroPath = Regex.Match(ADOBE_PRO_APP_PATH, @"""([^""]*)""").Value;
            }

            if (string.IsNullOrEmpty(acroPath))
            {
                acroPath = ADOBE_READER_APP_PATH;
            }

            Process process;

            if (!string.IsNullOrEmpty(acroPath))
            {
                startInfo.FileName = acroPath;
                startInfo.Arguments = $"/n \"{pdfFilePath}\"";
                startInfo.UseShellExecute = false;
            }
            else
            {
                try
                {
                    var application = DefaultProgramLookup.GetDefaultProgramPath(".pdf");

                    if (!string.IsNullOrEmpty(application))
                    {
                        startInfo.CreateNoWindow = true;
                        startInfo.FileName = application;
                        startInfo.Arguments = $"\"{pdfFilePath}\"";
                    }
                    else
                    {
                        // With no program known, the PDF path itself is started.
                        startInfo.FileName = pdfFilePath;
                    }
                }
                catch
                {
                    startInfo.FileName = pdfFilePath;
                }
            }

            Console.WriteLine($"Launching PDF reader for {pdfFileName}...");

            // Start can return null when no new process is created, for example when the file is
            // handed to a program that is already running.
            process = Process.Start(startInfo);

            if (process == null && !string.IsNullOrEmpty(acroPath))
            {
                //Sometimes, acrobat.exe is defined as the application for a file that doesn't exist

                process = GetAcrobatReaderProcess(pdfFileName);
            }

            else if (process != null)
            {
                try
                {
                    // ProcessName throws once the process has exited, so a launcher that handed
                    // off the file and quit is treated as no process.
                    if (string.IsNullOrEmpty(process.ProcessName))
                    {
                        process = null;
                    }
                }
                catch
                {
                    process = null;
                }
            }

            if (process != null)
            {
                // Exited is raised only when EnableRaisingEvents is set.
                process.EnableRaisingEvents = true;

                process.Exited += Process_Exited;
                process.Disposed += Process_Disposed;

                PDFReaderProcess = process;
            }
        }

        private void Process_Disposed(object sender, EventArgs e)
        {
            PDFReaderExited(PDFFilePath, PDFFileWatcher);
        }

        private void Process_Exited(object sender, EventArgs e)
        {
            PDFReaderExited(PDFFilePath, PDFFileWatcher);
        }

        private void StartWatcher(string pdfFilePath)
        {
            PDFFileWatcher = new FileSystemWatcher
            {
                Path = Path.GetDirectoryName(pdfFilePath),
                Filter = Path.GetFileName(pdfFilePath)
            };

            PDFFileWatcher.Changed += Watcher_Changed;
            PDFFileWatcher.Renamed += Watcher_Renamed;

            PDFFileWatcher.EnableRaisingEvents = true;
        }

        private void Watcher_Changed(object sender, FileSystemEventArgs e)
        {
            FileChanged(sender, e);
        }

        private void Watcher_Renamed(object sender, RenamedEventArgs e)
        {
            // Only a rename that ends on the watched name counts as a change.
            if (e.Name == Path.GetFileName(PDFFilePath))
            {
                FileChanged(sender, e);
            }
        }

        /// <summary>
        /// Finds a running AcroRd32 process whose main window title contains the file name, or
        /// returns null.
        /// </summary>
        public static Process GetAcrobatReaderProcess(string filename)
        {
            var processes = Process.GetProcessesByName("AcroRd32");

            return processes.FirstOrDefault(p => p.MainWindowTitle.Contains(filename));
        }
    }
}
