using AutoMapper;
using ElriZa.Robin.AddressBook.ContactList;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using Prism.Events;
using System.Windows;

namespace ElriZa.Robin.AddressBook
{
    /// <summary>
    /// Interaction logic for AddressBookWindow.xaml
    /// </summary>
    public partial class AddressBookWindow : PrismBootstrappedWindow
    {
        AddressBookWindowViewModel viewModel;

        /// <summary>
        /// The context has to be filled before InitializeComponent, because auto-wired view models
        /// read it in their constructors.
        /// </summary>
        public AddressBookWindow(AddressBookInput addressBookInput) : base(typeof(AddressBookModule), addressBookInput)
        {
            moduleManager.LoadModule(nameof(AddressBookModule));
            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var eventAggregator = bootstrapper.Container.Resolve(typeof(IEventAggregator)) as IEventAggregator;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            eventAggregator.GetEvent<CloseWindowEvent>().Subscribe(WindowClosedEvent);

            context.MainWindow = this;
            if (!(addressBookInput is null))
            {
                // use automapper to map the input to our context object which is passed to injected views/viewmodels
                mapper.Map<AddressBookInput, IContext>(addressBookInput, context);
            }
            InitializeComponent();
            // Keep the window's view model so the close handler can clear its Output on Cancel.
            viewModel = DataContext as AddressBookWindowViewModel;
        }

        /// <summary>
        /// True comes from OK and false from Cancel; setting DialogResult also ends ShowDialog.
        /// </summary>
        private void WindowClosedEvent(bool status)
        {
            // if a Close event is received with a false status, set our Output to null
            // otherwise the calling code will unexpectedly receive what was its existing recipient lists, as it will often use its own object to store output
            // and then examine it whether the dialog is closed or cancelled, and behaviour will be different between the two
            if (!status) viewModel.Output = null;
            DialogResult = status;
            this.Close();
        }
    }
}
