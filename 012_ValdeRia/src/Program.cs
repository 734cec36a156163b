/*
 * Initialises the merge library, then builds a MessageController on the folder given as the first
 * argument and polls every second until no document is open. With no argument it does nothing. Any
 * exception is written to the console and to the Application event log, and the program then ends.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using PDFMergerLibrary;

namespace ValdeRia
{
    class Program
    {
        static void Main(string[] args)
        {
            PDFMerger.InitAspose();

            var defaultPath = string.Empty;

            if (args.Length > 0)
            {
                defaultPath = args[0];

                try
                {
                    var controller = new MessageController(defaultPath);

                    while (!controller.Finished)
                    {
                        Thread.Sleep(1000);
                    }
                }

                catch( Exception ex)
                {
                    Console.Error.WriteLine(ex.Message);
                    Console.Error.WriteLine(ex.StackTrace);

                    using (EventLog eventLog = new EventLog("Application"))
                    {
                        eventLog.Source = "Application";
                        eventLog.WriteEntry($"Path: {defaultPath} {Environment.NewLine} {ex.Message}{Environment.NewLine}{ex.StackTrace}", EventLogEntryType.Error);
                    }
                }
            }
        }
    }
}
