/*
 * Starts the front-end process: it exits if another instance is running, sets up log4net, builds
 * MainView, wires the shared services through AppContext.Bootstrap and runs the message loop. A
 * background task hides the window two seconds after startup.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using log4net;
using log4net.Config;
using BrataNia.Client.Sync.Helper;
using RenteFen.Client.FrontView.Util;
using log4net.Util;
using AppContext = RenteFen.Client.FrontView.Util.AppContext;

namespace RenteFen.Client.FrontView
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // The count includes this process, so more than one means another instance is already
            // running under that process name.
            if (Process.GetProcessesByName("brilalio").Count() > 1)
            {
                return;
            }
            
            InitLog();
            
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            var view = new MainView();
            // Windows versions up to 6.1 keep the tool-window border; later versions get a fixed
            // single border.
            if (Environment.OSVersion.Version.Major < 6 ||
                (Environment.OSVersion.Version.Major == 6 && Environment.OSVersion.Version.Minor <= 1))
            {
                view.FormBorderStyle = FormBorderStyle.SizableToolWindow;
            }
            else
            {
                view.FormBorderStyle = FormBorderStyle.FixedSingle;
            }
            view.TopMost = true;
            
            // Needs the constructed view, because the dispatcher and communication manager report
            // through it.
            AppContext.Bootstrap(view);
            
            Task.Factory.StartNew(() =>
            {
                Thread.Sleep(2000);
                view.HideView();
            });
            Application.Run(view);
        }

        private static void InitLog()
        {
            // If the registry path is missing, Path.Combine with an empty string leaves just
            // "fv.log", a relative path. The property is set before Configure so the log4net
            // configuration can use it.
            var path = RegistryHelper.ReadClientDataPath() ?? string.Empty;
            GlobalContext.Properties["LogFullPathAndFilename"] = Path.Combine(path, @"fv.log");
            XmlConfigurator.Configure();

            var log = LogManager.GetLogger("Program");
            log.Info("Starting brilalio...");
        }

    }
}
