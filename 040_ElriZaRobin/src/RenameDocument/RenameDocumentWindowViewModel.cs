/*
 * View model for the rename dialog. It copies the name and description from the shared context
 * when constructed and exposes localised labels. OK validates the name, stores it in Output and
 * publishes CloseWindowEvent with true. Cancel publishes false and leaves Output unset, so the
 * caller should read Output only after a true result. Validation failures show an error box titled
 * with the context's WindowTitle and keep the dialog open.
 */
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Extensions;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using static ElriZa.Robin.Common.Localisation.LocalisationUtils;

namespace ElriZa.Robin.RenameDocument
{
    public class RenameDocumentWindowViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;
        private string _documentName;
        private string _description;
        private string _header;
        private string _renamePrompt;
        private string _cancelButtonText;

        public DelegateCommand OkCommand
        {
            get; private set;
        }

        public DelegateCommand CancelCommand
        {
            get; private set;
        }

        public RenameDocumentWindowViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            _context = context;

            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            // Init runs once, so later changes to the context are not reflected in these
            // properties.
            Init();
        }

        /// <summary>
        /// Output stays null unless OK passes validation.
        /// </summary>
        public RenameDocumentOutput Output
        {
            get; set;
        }

        public string DocumentName
        {
            get { return _documentName; }
            set { SetProperty(ref _documentName, value); }
        }

        public string Description
        {
            get { return _description; }
            set { SetProperty(ref _description, value); }
        }

        public string Header
        {
            get { return _header; }
            set { SetProperty(ref _header, value); }
        }

        public string RenamePrompt
        {
            get { return _renamePrompt; }
            set { SetProperty(ref _renamePrompt, value); }
        }

        public string CancelButtonText
        {
            get { return _cancelButtonText; }
            set { SetProperty(ref _cancelButtonText, value); }
        }

        private void ExecuteOkCommand()
        {
            // Output is assigned before the close event is published, so it is already set when
            // the window closes.
            if (Validate())
            {
                Output = new RenameDocumentOutput();
                Output.NewDocumentName = DocumentName;
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
        }

        /// <summary>
        /// A blank or whitespace-only name such as "   " fails the first check before the
        /// illegal-character test runs. Each failure shows its own error box and returns false.
        /// </summary>
        private bool Validate()
        {
            if (string.IsNullOrWhiteSpace(DocumentName))
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = _context.WindowTitle,
                    Message = GetResource("customMessageBox_EnterDocName_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = System.Windows.MessageBoxImage.Error
                });

                return false;
            }
            if(DocumentName.ContainsIllegalCharacters())
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = _context.WindowTitle,
                    Message = GetResource("customMessageBox_InvalidDocName_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = System.Windows.MessageBoxImage.Error
                });
                return false;
            }
            return true;
        }

        private void ExecuteCancelCommand()
        {
            // Output is left untouched, so a cancelled dialog gives a false result with Output
            // still null.
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        private void SetLocalisationResources()
        {
            Header = GetResource("renameDocumentWindow_Header_Label");
            RenamePrompt = GetResource("renameDocumentWindow_RenamePrompt_Label");
            CancelButtonText = GetResource("renameDocumentWindow_CancelButton_Label");
        }

        private void Init()
        {
            // The description is copied too, although OK returns only the new name.
            DocumentName = _context.DocumentName;
            Description = _context.Description;
            SetLocalisationResources();
        }
    }
}
