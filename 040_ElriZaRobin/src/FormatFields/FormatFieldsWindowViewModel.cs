/*
 * Drives the format window's OK and Cancel buttons. The current format arrives through
 * SelectedFormatChanged rather than being set here, and OK closes the window only once a format is
 * chosen, leaving that format in Output. Both buttons close the window by publishing
 * CloseWindowEvent, which the window turns into its dialog result.
 */
using ElriZa.Content.SelriTixter;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System.Windows;

namespace ElriZa.Robin.FormatFields
{
    public class FormatFieldsWindowViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;

        public FormatFieldsWindowViewModel(IEventAggregator eventAggregator,IContext context)
        {
            _eventAggregator = eventAggregator;
            _context = context;
            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            // Any publisher of SelectedFormatChanged updates SelectedFormat through this
            // subscription, even one living in another view model.
            _eventAggregator.GetEvent<SelectedFormatChanged>().Subscribe(SelectedFormatChangeHandle);
            SetLocalisationResources();
        }

        private ElriZa.Content.SelriTixter.FieldFormat _selectedFormat;
        /// <summary>
        /// Kept in step with SelectedFormatChanged; OK copies it into Output.
        /// </summary>
        public ElriZa.Content.SelriTixter.FieldFormat SelectedFormat
        {
            get { return _selectedFormat; }
            set { SetProperty(ref _selectedFormat, value); }
        }

        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        /// <summary>
        /// Null until OK passes validation; Cancel leaves it as it is.
        /// </summary>
        public FormatFieldsOutput Output { get; set; }


        private string _warningTextResource;
        public string WarningTextResource
        {
            get { return _warningTextResource; }
            set { SetProperty(ref _warningTextResource, value); }
        }
        private string _titleResource;
        public string TitleResource
        {
            get { return _titleResource; }
            set { SetProperty(ref _titleResource, value); }
        }

        private string _okResource;
        public string OKResource
        {
            get { return _okResource; }
            set { SetProperty(ref _okResource, value); }
        }
        private string _cancelResource;
        public string CancelResource
        {
            get { return _cancelResource; }
            set { SetProperty(ref _cancelResource, value); }
        }

        /// <summary>
        /// The title, button captions and warning text are looked up once, at construction.
        /// </summary>
        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("formatFieldsWindow_Title");
            OKResource = LocalisationUtils.GetResource("formatFieldsWindow_OKButton_Label");
            CancelResource = LocalisationUtils.GetResource("formatFieldsWindow_CancelButton_Label");
            WarningTextResource = LocalisationUtils.GetResource("formatFieldsWindow_OKButtonWarningText_Label");
        }
        public void ExecuteOkCommand()
        {
            if (Validate())
            {
                // Output is set before publishing, since the window's handler closes the dialog as
                // soon as the event fires.
                Output = new FormatFieldsOutput
                {
                    SelectedFormat= SelectedFormat
                };
                this._eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
        }
        /// <summary>
        /// Returns false and shows an error box titled with the context's window title when no
        /// format is selected, so the window stays open.
        /// </summary>
        public bool Validate()
        {
            if (this.SelectedFormat == null)
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                {
                    WindowTitle = _context.WindowTitle,
                    Message = LocalisationUtils.GetResource("customMessageBox_SelectFormat_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Error
                });
                return false;
            }
            return true;
        }
        public void ExecuteCancelCommand()
        {
            // Publishing false gives the window a false dialog result without touching Output.
            this._eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        private void SelectedFormatChangeHandle(ElriZa.Content.SelriTixter.FieldFormat fieldFormat)
        {
            this.SelectedFormat = fieldFormat;
        }
    }
}
