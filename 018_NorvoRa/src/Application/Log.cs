/*
 * Collects log messages in one process-wide buffer and echoes each one to debug output and the
 * console; WriteLogToFile writes the whole buffer to SolvoRo.log in the temp folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace NorvoRa.Application
{
    public static class Log
    {
        /// <summary>
        /// The buffer is never cleared, so each write contains everything logged since the process
        /// started.
        /// </summary>
        private static StringBuilder logText = new StringBuilder();

        /// <summary>
        /// Single-string calls bind to this overload, so braces in exception text are not parsed as
        /// format items.
        /// </summary>
        public static void LogEvent(String Message)
        {
            Debug.WriteLine(Message);
            Console.WriteLine(Message);
            logText.AppendLine(Message);
        }

        public static void LogEvent(String Format, params object[] Arguments)
        {
            var Message = String.Format(Format, Arguments);

            Debug.WriteLine(Message);
            Console.WriteLine(Message);
            logText.AppendLine(Message);            
        }

        public static void WriteLogToFile()
        {
            var LogFile = Path.Combine(Path.GetTempPath(), @"SolvoRo.log");

            LogEvent("File written to: {0}", LogFile);

            // Each run overwrites the previous SolvoRo.log in the temp folder.
            File.WriteAllText(LogFile, logText.ToString());
        }
    }
}
