/*
 * Supplies the About dialog's bindings. The application details are read straight from the
 * injected context on every get, while the title and button labels are fixed once in the
 * constructor. Pressing OK publishes the close event with false on the aggregator, and the
 * window's subscription on that same aggregator turns it into Close.
 */
using ElriZa.Robin.Common.Localisation;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using ElriZa.Robin.Common;

namespace ElriZa.Robin.Settings
{
    public class AboutWindowViewModel : BindableBase
    {
        private string _titleResource;
        private string _okButtonResource;

        private readonly IContext _context;
        private readonly IEventAggregator _eventAggregator;

        /// <summary>
        /// These do not raise change notifications, so the values must already be in the context
        /// before the view binds.
        /// </summary>
        public string ApplicationTitle => _context.ApplicationTitle;
        public string ProductVersion => _context.ProductVersion;
        public string Copyright => _context.Copyright;
        public string CompanyName => _context.CompanyName;
        public string WebAddress => _context.WebAddress;

        public string TitleResource { get => _titleResource; set => SetProperty(ref _titleResource, value); }
        public string OkButtonResource { get => _okButtonResource; set => SetProperty(ref _okButtonResource, value); }

        public DelegateCommand OkCommand { get; private set; }

        public AboutWindowViewModel(IContext context, IEventAggregator eventAggregator)
        {
            _context = context;
            _eventAggregator = eventAggregator;

            // This is an ordinal, case-sensitive match: only the exact value "Word" gets localised
            // resources, and any other value, including null, gets the English defaults.
            if (_context.SourceApplication == "Word")
            {
                SetLocalisationResources();
            }
            else
            {
                SetDefaultResources();
            }

            OkCommand = new DelegateCommand(ExecuteOkCommand);
        }

        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("aboutWindow_Title");
            OkButtonResource = LocalisationUtils.GetResource("aboutWindow_OKButton_Label");
        }

        private void SetDefaultResources()
        {
            TitleResource = "About";
            OkButtonResource = "Close";
        }

        private void ExecuteOkCommand()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }
    }
}
