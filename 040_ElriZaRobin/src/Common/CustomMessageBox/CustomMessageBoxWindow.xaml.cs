/*
 * Modal message box window. The constructor loads its module, copies the caller's input into the
 * context and subscribes to CloseWindowEvent. A button in the view model publishes that event,
 * which sets DialogResult and closes the window. ShowCustomMessageBox shows the window modally and
 * returns the view model's Output.
 */
using AutoMapper;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;

namespace ElriZa.Robin.Common.CustomMessageBox
{
    /// <summary>
    /// Interaction logic for CustomMessageBoxWindow.xaml
    /// </summary>
    public partial class CustomMessageBoxWindow : PrismCommon.PrismBootstrappedWindow
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="customMessageBoxInput">Model for Custom message box window</param>
        public CustomMessageBoxWindow(CustomMessageBoxInput customMessageBoxInput)
                    : base(typeof(CustomMessageBoxModule), customMessageBoxInput)
        {
            this.moduleManager.LoadModule(nameof(CustomMessageBoxModule));

            ICustomMessageBoxContext customMessageBoxContext =
                this.bootstrapper.Container.Resolve(typeof(ICustomMessageBoxContext)) as ICustomMessageBoxContext;
            var Mapper = this.bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;

            var eventAggregator = this.bootstrapper.Container.Resolve(typeof(Prism.Events.IEventAggregator))
                                as Prism.Events.IEventAggregator;
            // Subscribing here lets the view model close the window without holding a reference to
            // it.
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowCloseEvent);

            // Mapping comes before InitializeComponent, so anything created while the XAML loads
            // reads the caller's values.
            Mapper.Map(customMessageBoxInput, customMessageBoxContext);
            InitializeComponent();
        }

        #region EventMethods

        private void WindowCloseEvent(CustomMessageBoxOutput output)
        {
            // Both buttons publish Status true, so ShowDialog returns true; a null output leaves
            // DialogResult null.
            this.DialogResult = output?.Status;
            this.Close();
        }

        private void TitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove throws unless the left button is down, so it is called only while pressed.
            if (e.ButtonState == MouseButtonState.Pressed) this.DragMove();
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        #endregion EventMethods

        #region Methods

        /// <summary>
        /// Creates instance of Custom message box and shows its dialog
        /// </summary>
        /// <param name="customMessageBoxInput">Model for Custom message box window</param>
        public static CustomMessageBoxOutput ShowCustomMessageBox(CustomMessageBoxInput customMessageBoxInput)
        {
            CustomMessageBoxWindow customMessageBoxWindow = new CustomMessageBoxWindow(customMessageBoxInput);
            // Making the process's main window the owner keeps the dialog above it.
            new WindowInteropHelper(customMessageBoxWindow).Owner = Process.GetCurrentProcess().MainWindowHandle;

            var viewModel = customMessageBoxWindow.DataContext as CustomMessageBoxWindowViewModel;

            // Closing with the X button leaves DialogResult unset, so ShowDialog is not true and
            // the caller gets null rather than an Output.
            if (customMessageBoxWindow.ShowDialog() == true)
                return viewModel?.Output;
            else
                return null;
        }
        #endregion Methods
    }
}
