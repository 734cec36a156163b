/*
 * Log viewer window that loads LogViewerModule before InitializeComponent, so the module's
 * registrations are done before the XAML is built.
 */
using ElriZa.Robin.PrismCommon;
using Prism.Modularity;
using System.Windows;

namespace ElriZa.Robin.Logging
{
    public partial class LogViewerWindow : PrismBootstrappedWindow
    {
        public LogViewerWindow() : base(typeof(LogViewerModule), null)
        {
            moduleManager.LoadModule<LogViewerModule>();
            InitializeComponent();
        }
    }
}
