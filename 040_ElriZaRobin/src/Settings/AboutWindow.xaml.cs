/*
 * Hosts the About dialog. The constructor resolves the context, mapper and event aggregator from
 * the window's container, subscribes to the close event, copies the caller's input into the
 * context, and only then loads the XAML.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Navigation;
using AutoMapper;
using Prism.Ioc;
using Prism.Modularity;
using Prism.Mvvm;
using Prism.Events;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.Settings
{
    public partial class AboutWindow : PrismBootstrappedWindow
    {
        private readonly IContext _context;
        public AboutWindow(SettingsInput settingsInput)
            : base(typeof(SettingsModule), settingsInput)
        {
            _context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);
            // Done before InitializeComponent so anything built while the XAML loads sees the
            // caller's values.
            mapper.Map(settingsInput, _context);
            InitializeComponent();
        }

        private void WindowCloseEvent(bool result)
        {
            // Closes whatever the bool payload is.
            Close();
        }
        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            var info = new ProcessStartInfo(e.Uri.ToString())
            {
                UseShellExecute = true
            };
            Process.Start(info);
        }
    }
}
