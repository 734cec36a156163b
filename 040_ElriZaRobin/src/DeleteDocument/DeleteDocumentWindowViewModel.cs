/*
 * View model for the delete confirmation dialog: fills its labels from localisation resources,
 * collects a delete reason, and ends the dialog by publishing CloseWindowEvent. OK refuses an
 * empty reason when the context requires one, showing a message box and leaving the dialog open;
 * otherwise it stores the reason in Output and publishes true. Cancel publishes false and leaves
 * Output untouched. The window subscribes to that event and turns the payload into its
 * DialogResult.
 */
using System.Windows;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.DeleteDocument
{
    using ElriZa.Robin.Common.CustomMessageBox;
    using ElriZa.Robin.Common.Localisation;

    public class DeleteDocumentWindowViewModel : BindableBase
    {
        #region private members

        private readonly IContext _context;
        private readonly IEventAggregator _eventAggregator;

        private string _cancelButtonText;
        private string _okButtonText;

        #endregion

        #region public members

        /// <summary>
        /// Plain auto-properties with no change notification, so only the values set during
        /// construction reach the view.
        /// </summary>
        public string WindowTitle { get; set; }

        public string DockPanelHeader { get; set; }

        public DeleteDocumentOutput Output { get; set; }

        public DelegateCommand OkCommand { get; private set; }

        public DelegateCommand CancelCommand { get; private set; }

        private string _deleteReason = string.Empty;

        public DeleteDocumentWindowViewModel(IContext context, IEventAggregator eventAggregator)
        {
            _context = context;
            _eventAggregator = eventAggregator;

            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);

            // Labels are resolved once here, so the context must already hold DocumentType when
            // the view model is created.
            Init();
        }

        private void Init()
        {
            SetLocalisationResources();
        }
        
        public string DeleteReason
        {
            get => _deleteReason;
            set => SetProperty(ref _deleteReason, value);
        }

        public string CancelButtonText
        {
            get => _cancelButtonText;
            set => SetProperty(ref _cancelButtonText, value);
        }

        public string OKButtonText
        {
            get => _okButtonText;
            set => SetProperty(ref _okButtonText, value);
        }
        
        private void SetLocalisationResources()
        {
            // Template gets the document title; any other DocumentType gets the workbook title.
            WindowTitle = _context.DocumentType == DocumentType.Template ?
                LocalisationUtils.GetResource("deleteDocumentWindow_DeleteDocument_Title")
                : LocalisationUtils.GetResource("deleteDocumentWindow_DeleteWorkbook_Title");

            DockPanelHeader = LocalisationUtils.GetResource("deleteDocumentWindow_DockPanelHeader_Label");
            CancelButtonText = LocalisationUtils.GetResource("deleteDocumentWindow_CancelButton_Label");
            OKButtonText = LocalisationUtils.GetResource("deleteDocumentWindow_OKButton_Label");
        }

        #endregion

        #region private methods

        private void ExecuteOkCommand()
        {
            // Only a null or empty reason counts as missing, so a reason made of spaces passes;
            // with ForceDeleteReason false, an empty reason goes straight into Output.
            if (string.IsNullOrEmpty(DeleteReason) && _context.ForceDeleteReason)
            {
                // The chosen text fills the format argument of the reason-for-deletion message, so
                // the message names a document or a workbook.
                var typeText = _context.DocumentType == DocumentType.Template ?
                    LocalisationUtils.GetResource("customMessageBox_TypeDocument_Message")
                    : LocalisationUtils.GetResource("customMessageBox_TypeWorkbook_Message");
                var input = new CustomMessageBoxInput()
                    {
                        WindowTitle = _context.WindowTitle,
                        Message =
                            string.Format(
                                LocalisationUtils.GetResource("customMessageBox_ReasonForDeletion_Message"), typeText),
                        Button = CustomMessageBoxButton.OK,
                        Icon = MessageBoxImage.Information
                    };
                ElriZa.Robin.Common.CustomMessageBox.CustomMessageBoxWindow.ShowCustomMessageBox(input);
                // Returning here keeps the dialog open and leaves Output null.
                return;
            }

            // Output is set only once the reason check passes, so callers should read it only
            // after a true result.
            Output = new DeleteDocumentOutput()
            {
                DeleteReason = DeleteReason
            };

            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        private void ExecuteCancelCommand()
        {
            // Output is not set on cancel.
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        #endregion
    }
}
