/*
 * Backs the address book window. It reads the title and icon from the shared context once, at
 * construction. It keeps Output in step with the recipient fields by copying each To, Cc and Bcc
 * string that RecipientViewModel publishes. The window sets Output to null on cancel.
 */
using ElriZa.Robin.PrismCommon;
using ElriZa.Robin.Utility;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.AddressBook
{
    public class AddressBookWindowViewModel : BindableBase
    {
        private readonly IContext _context;

        #region Properties

        public string Title { get; set; }
        public BitmapImage WindowIcon { get; set; }

        public AddressBookOutput Output { get; set; }
        public AddressBookWindowViewModel(IContext context, IEventAggregator eventAggregator)
        {
            _context = context;
            Title = context.WindowTitle;
            WindowIcon = ImageUtil.ConvertToBitmapImage(context.WindowIcon);

            // A fresh instance exists before the subscriptions below, so the first events have
            // somewhere to land.
            if (Output == null)
            {
                Output = new AddressBookOutput();
            }

            eventAggregator.GetEvent<CcChangedEvent>().Subscribe(CcChanged);
            eventAggregator.GetEvent<BccChangedEvent>().Subscribe(BccChanged);
            eventAggregator.GetEvent<ToChangedEvent>().Subscribe(ToChanged);
        }

        #endregion Properties
        private void CcChanged(string ccAddresses)
        {
            Output.Cc = ccAddresses;
        }

        private void BccChanged(string bccAddresses)
        {
            Output.Bcc = bccAddresses;
        }

        private void ToChanged(string toAddresses)
        {
            Output.To = toAddresses;
        }
    }
}
