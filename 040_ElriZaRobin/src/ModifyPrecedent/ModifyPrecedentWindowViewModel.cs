/*
 * Backs the modify-precedent dialog, which collects a change reason. The constructor takes the
 * shared context, which the window has already filled from the caller's input, copies its title
 * and sets localized labels; the header text depends on IsPrecedent and the service region. OK
 * checks the reason when UpdateWarning is set, fills Output and publishes a true close event.
 * Cancel publishes false and leaves Output untouched. The window's subscriber closes itself on
 * either event.
 */
using AutoMapper;
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System.Windows;
using System.Windows.Forms;

namespace ElriZa.Robin.ModifyPrecedent
{
    public class ModifyPrecedentWindowViewModel : BindableBase
    {
        #region Variables
        private readonly IContext _context;
        private readonly IMapper _mapper;
        private readonly IEventAggregator _eventAggregator;
        private readonly ILeapPathService _leapPathService;
        /// <summary>
        /// Written into every output the OK command produces; no other flag value is set here.
        /// </summary>
        private const string PRECEDENT_CHANGE_FLAG_UPDATED = "UPDATE";
        private string _header;
        private string _changeReason;
        private string _reasonForChangeLabel;
        private string _cancelButtonLabel;
        private string _okButtonLabel;
        #endregion

        #region Public Properties
        public string WindowTitle { get; set; }
        public ModifyPrecedentOutput Output { get; set; }
        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        #endregion

        #region Constructors
        public ModifyPrecedentWindowViewModel(IContext context, IEventAggregator eventAggregator, IMapper mapper)
        {
            // Resolved through the static service locator rather than through the constructor;
            // only its Region is read, when the header is chosen.
            _leapPathService = ServiceLocator.Resolve<ILeapPathService>();
            _mapper = mapper;
            _context = context;
            _eventAggregator = eventAggregator;
            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            // Copied once, so later changes to the context's title do not update this property,
            // which also raises no change notification.
            WindowTitle = context.WindowTitle;
            Init();
        }
        #endregion
        #region Private Methods
        private void Init()
        {
            SetLocalisationResources();
        }

        private void ExecuteOkCommand()
        {
            // Applies when a warning is required and no reason was typed. Without Ctrl held, an
            // information box is shown and the method returns, so the dialog stays open. With Ctrl
            // held, a stock localized reason is filled in and OK goes on. A reason of only spaces
            // passes, because only null or empty is checked.
            if (_context.UpdateWarning && string.IsNullOrEmpty(ChangeReason))
            {
                if ((System.Windows.Forms.Control.ModifierKeys & Keys.Control) != Keys.Control)
                {
                    CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                    {
                        WindowTitle = _context.WindowTitle,
                        Message = LocalisationUtils.GetResource("customMessageBox_ModifyPrecedent_Message"),
                        Button = CustomMessageBoxButton.OK,
                        Icon = MessageBoxImage.Information
                    });
                    return;
                }
                else
                    ChangeReason = LocalisationUtils.GetResource("modifyPrecedentWindow_ChangeReason_Label");
            }

            // Output must be set before publishing, because the window's handler closes the window
            // as soon as the event is raised.
            Output = new ModifyPrecedentOutput() { ChangeReason = ChangeReason, PrecedentChangeFlag = PRECEDENT_CHANGE_FLAG_UPDATED };
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        private void SetLocalisationResources()
        {
            #region Labels
            // A precedent gets the template header when the region is exactly "us" and the
            // precedent header otherwise; a non-precedent always gets the document header.
            if (_context.IsPrecedent)
                Header = _leapPathService.Region == "us" ? LocalisationUtils.GetResource("modifyPrecedentWindow_TemplateHeaderText_Label") : LocalisationUtils.GetResource("modifyPrecedentWindow_PrecedentHeaderText_Label");
            else
                Header = LocalisationUtils.GetResource("modifyPrecedentWindow_DocumentHeaderText_Label");
            ReasonForChangeLabel = LocalisationUtils.GetResource("modifyPrecedentWindow_ReasonForChange_Label");
            CancelButtonLabel = LocalisationUtils.GetResource("modifyPrecedentWindow_CancelButton_Label");
            OKButtonLabel = LocalisationUtils.GetResource("modifyPrecedentWindow_OKButton_Label");
            #endregion
        }

        /// <summary>
        /// Closes with a false result; Output is not assigned here.
        /// </summary>
        private void ExecuteCancelCommand()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }
        #endregion
        #region Public Properties
        public string Header
        {
            get { return _header; }
            set { SetProperty(ref _header, value); }
        }

        /// <summary>
        /// Bound to the reason box; ExecuteOkCommand may also write the stock reason here when Ctrl
        /// is held.
        /// </summary>
        public string ChangeReason
        {
            get { return _changeReason; }
            set { SetProperty(ref _changeReason, value); }
        }

        public string ReasonForChangeLabel
        {
            get { return _reasonForChangeLabel; }
            set { SetProperty(ref _reasonForChangeLabel, value); }
        }

        public string CancelButtonLabel
        {
            get { return _cancelButtonLabel; }
            set { SetProperty(ref _cancelButtonLabel, value); }
        }

        public string OKButtonLabel
        {
            get { return _okButtonLabel; }
            set { SetProperty(ref _okButtonLabel, value); }
        }
        #endregion
    }
}
