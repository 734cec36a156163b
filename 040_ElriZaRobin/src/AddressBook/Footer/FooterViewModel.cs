/*
 * Backs the OK and Cancel buttons. Each command publishes the address book CloseWindowEvent, true
 * for OK and false for Cancel. The window's subscriber sets DialogResult from that value and
 * closes. On false the window also discards its output, so the caller gets no recipients after
 * Cancel.
 */
using ElriZa.Services.Contracts;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.AddressBook.Footer
{
    public class FooterViewModel : BindableBase
    {
        #region Fields

        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;

        #endregion Fields

        #region Commands

        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }

        #endregion Commands

        #region Constructors

        public FooterViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            OkCommand = new DelegateCommand(Ok);
            CancelCommand = new DelegateCommand(Cancel);
            _context = context;
        }

        #endregion Constructors

        #region Methods

        private void Ok()
        {
            // Neither command checks the recipients; OK closes the window without any validation.
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        private void Cancel()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        #endregion Methods
    }
}
