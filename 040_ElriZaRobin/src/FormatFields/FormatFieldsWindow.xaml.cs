/*
 * Hosts the format window. It loads its module, copies the caller's input into the shared context,
 * and closes with a dialog result when CloseWindowEvent is published.
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using Prism.Ioc;
using System.Windows;
using Prism.Modularity;


namespace ElriZa.Robin.FormatFields
{
    /// <summary>
    /// Interaction logic for formatFieldsWindow.xaml
    /// </summary>
    public partial class FormatFieldsWindow : PrismBootstrappedWindow
    {
        public FormatFieldsWindow(FormatFieldsInput formatFieldsInput) : base(typeof(FormatFieldsModule), formatFieldsInput)
        {
            // Loading the module first puts its registrations in the container before anything is
            // resolved below.
            moduleManager.LoadModule<FormatFieldsModule>();
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowClosedEvent);
            // Mapping before InitializeComponent means anything built while the XAML loads already
            // sees the caller's values.
            mapper.Map(formatFieldsInput, context);
            InitializeComponent();
        }

        private void WindowClosedEvent(bool status)
        {
            // Setting DialogResult requires the window to have been opened with ShowDialog; true
            // means OK and false means cancel.
            this.DialogResult = status;
            Close();
        }
    }
}
