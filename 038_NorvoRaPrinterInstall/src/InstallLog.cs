/*
 * Collects installer messages in memory while echoing each one to the debugger and the console. On
 * request, it writes the whole collection to a log file in the temp folder.
 */
using System;
using System.Text;

namespace NorvoRa.PrinterInstall
{
    public static class InstallLog
    {
        static StringBuilder logText = new StringBuilder();

        public static void LogEvent(string Message)
        {
            System.Diagnostics.Debug.WriteLine(Message);
            Console.WriteLine(Message);
            logText.AppendLine(Message);
        }

        public static void LogEvent(string Format, params Object[] Arguments)
        {
            var message = String.Format(Format, Arguments);
            System.Diagnostics.Debug.WriteLine(message);
            Console.WriteLine(message);
            logText.AppendLine(message);
        }

        public static void WriteLogToFile()
        {
            var filePath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "SolvoRoInstaller.log");

            // Logged before the write so that the file's own path appears as its last line.
            LogEvent("File written to: {0}", filePath);
            System.IO.File.WriteAllText(filePath, logText.ToString());
        }
    }
}
