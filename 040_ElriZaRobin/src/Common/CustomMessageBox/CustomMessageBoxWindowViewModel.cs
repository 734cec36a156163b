/*
 * Drives the message box window from the shared context. The constructor copies the message and
 * title, turns the icon choice into an image, and sets button labels and visibility. Two commands
 * back the buttons; each builds an Output, runs the matching context callback and publishes
 * CloseWindowEvent, which the window handles by closing. Output stays null until a button is
 * pressed.
 */
using ElriZa.Robin.Common.Localisation;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System.Drawing;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.Common.CustomMessageBox
{
    public class CustomMessageBoxWindowViewModel : BindableBase
    {
        #region Fields

        private readonly IEventAggregator _eventAggregator;
        private readonly ICustomMessageBoxContext _context;
        private bool _containsButtonYesNo;  //// This is required to flag if yes no buttons are shown
        /// <summary>
        /// Replaced in the constructor by the context's title, even when that title is null.
        /// </summary>
        private string _title = "NORVALE";
        private string _message;
        private string _buttonOKText;
        private string _buttonCancelText;
        private ImageSource _icon;
        /// <summary>
        /// Both visibility flags start false and are set true in this class only by
        /// ConfigureButtons.
        /// </summary>
        private bool _isButtonOKVisible;
        private bool _isButtonCancelVisible;
        /// <summary>
        /// Width of the icon column; GetIconImage sets it to zero when no icon is shown.
        /// </summary>
        private int _iconGridWidth = 45;
        private CustomMessageBoxResult _result;

        #endregion Fields

        #region Properties

        /// <summary>
        /// To be used for dialog response indication
        /// </summary>
        public DelegateCommand ButtonOKCommand { get; private set; }

        /// <summary>
        /// To be used for dialog response indication
        /// </summary>
        public DelegateCommand ButtonCancelCommand { get; private set; }

        /// <summary>
        /// Set by the two commands; the window returns it after ShowDialog reports true.
        /// </summary>
        public CustomMessageBoxOutput Output { get; set; }

        public string Title
        {
            get { return _title; }
            set { SetProperty(ref _title, value); }
        }

        public string Message
        {
            get { return _message; }
            set { SetProperty(ref _message, value); }
        }

        public string ButtonOKText
        {
            get { return _buttonOKText; }
            set { SetProperty(ref _buttonOKText, value); }
        }

        public string ButtonCancelText
        {
            get { return _buttonCancelText; }
            set { SetProperty(ref _buttonCancelText, value); }
        }

        public ImageSource Icon
        {
            get { return _icon; }
            set { SetProperty(ref _icon, value); }
        }

        public bool IsButtonOKVisible
        {
            get { return _isButtonOKVisible; }
            set { SetProperty(ref _isButtonOKVisible, value); }
        }

        public bool IsButtonCancelVisible
        {
            get { return _isButtonCancelVisible; }
            set { SetProperty(ref _isButtonCancelVisible, value); }
        }

        public int IconGridWidth
        {
            get { return _iconGridWidth; }
            set { SetProperty(ref _iconGridWidth, value); }
        }

        public CustomMessageBoxResult Result
        {
            get { return _result; }
            private set { SetProperty(ref _result, value); }
        }
        #endregion Properties

        #region Constructor

        /// <summary>
        /// Both dependencies come from the container, and the context must already hold the mapped
        /// input because it is read at once.
        /// </summary>
        public CustomMessageBoxWindowViewModel(IEventAggregator eventAggregator, ICustomMessageBoxContext context)
        {
            _eventAggregator = eventAggregator;
            _context = context;

            // The context is read once here, so later changes to it do not reach these properties.
            Message = context.Message;
            Title = context.WindowTitle;
            // GetIconImage runs before the buttons are configured and may also change
            // IconGridWidth.
            Icon = GetIconImage(context.Icon);
            ConfigureButtons(context.Button);

            ButtonOKCommand = new DelegateCommand(ExecuteOkCommand);
            ButtonCancelCommand = new DelegateCommand(ExecuteCancelCommand);
        }

        #endregion Constructor

        #region Methods

        /// <summary>
        /// handles button texts to be appropriately displayed
        /// </summary>
        /// <param name="buttons"> type of buttons to be shown</param>
        private void ConfigureButtons(CustomMessageBoxButton buttons)
        {
            // An unlisted button value leaves both buttons hidden, so the window can only close
            // with X. Yes/No/Cancel shows Yes and No; its cancel is X, which returns null.
            switch (buttons)
            {
                // Only OK is shown; Cancel keeps its default hidden state and gets no label.
                case CustomMessageBoxButton.OK:
                    ButtonOKText = LocalisationUtils.GetResource("customMessageBox_OKCommand_Label");
                    IsButtonOKVisible = true;
                    _containsButtonYesNo = false;
                    break;

                case CustomMessageBoxButton.OKCancel:
                    ButtonOKText = LocalisationUtils.GetResource("customMessageBox_OKCommand_Label");
                    ButtonCancelText = LocalisationUtils.GetResource("customMessageBox_CancelCommand_Label");
                    IsButtonOKVisible = true;
                    IsButtonCancelVisible = true;
                    _containsButtonYesNo = false;
                    break;

                case CustomMessageBoxButton.YesNoCancel:
                case CustomMessageBoxButton.YesNo:
                    ButtonOKText = LocalisationUtils.GetResource("customMessageBox_YesCommand_Label");
                    ButtonCancelText = LocalisationUtils.GetResource("customMessageBox_NoCommand_Label");
                    IsButtonOKVisible = true;
                    IsButtonCancelVisible = true;
                    // The commands read this flag to report Yes and No instead of OK and Cancel.
                    _containsButtonYesNo = true;
                    break;

                // LearnMoreClose also sets the yes/no flag, so Learn more reports Yes and Close
                // reports No.
                case CustomMessageBoxButton.LearnMoreClose:
                    ButtonOKText = LocalisationUtils.GetResource("customMessageBox_LearnMoreCommand_Label");
                    ButtonCancelText = LocalisationUtils.GetResource("customMessageBox_CloseCommand_Label");
                    IsButtonOKVisible = true;
                    IsButtonCancelVisible = true;
                    _containsButtonYesNo = true;
                    break;
            }
        }

        /// <summary>
        /// creates image source based on user selection image
        /// </summary>
        /// <param name="icon"> user selected image - Default is none</param>
        private ImageSource GetIconImage(MessageBoxImage icon)
        {
            Icon systemIcon = null;
            // MessageBoxImage aliases share values, so Hand and Stop take the Error case,
            // Exclamation the Warning case and Asterisk the Information case. None and any other
            // value fall to default.
            switch (icon)
            {
                case MessageBoxImage.Error:
                    systemIcon = SystemIcons.Error;
                    break;

                case MessageBoxImage.Question:
                    systemIcon = SystemIcons.Question;
                    break;

                case MessageBoxImage.Warning:
                    systemIcon = SystemIcons.Warning;
                    break;

                case MessageBoxImage.Information:
                    systemIcon = SystemIcons.Information;
                    break;

                default:
                    systemIcon = null;
                    IconGridWidth = 0; //If there is no icon - shrink to zero to free up this space for message text
                    break;
            }

            // Only the default branch leaves systemIcon null, which skips the bitmap conversion.
            if (systemIcon == null)
                return null;

            // Int32Rect.Empty converts the whole icon rather than a cropped region.
            return Imaging.CreateBitmapSourceFromHIcon(
                        systemIcon.Handle,
                        Int32Rect.Empty,
                        BitmapSizeOptions.FromEmptyOptions());
        }

        /// <summary>
        /// PublishMessage when OK is clicked
        /// </summary>
        private void ExecuteOkCommand()
        {
            // Status is true for both buttons, and only Result tells them apart: with yes/no
            // labels, OK becomes Yes; otherwise it stays OK.
            Output = new CustomMessageBoxOutput
            {
                Status = true,
                Result = _containsButtonYesNo ? CustomMessageBoxResult.Yes : CustomMessageBoxResult.OK
            };

            // The callback runs before the close event is published, so the window is still open
            // while it runs. If it throws, nothing is published and the window stays open.
            _context.OKMethod?.Invoke();
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(Output);
        }

        /// <summary>
        /// PublishMessage when Cancel is clicked
        /// </summary>
        private void ExecuteCancelCommand()
        {
            // Mirrors the OK command: Cancel becomes No when yes/no labels are shown, and
            // otherwise stays Cancel.
            Output = new CustomMessageBoxOutput
            {
                Status = true,
                Result = _containsButtonYesNo ? CustomMessageBoxResult.No : CustomMessageBoxResult.Cancel
            };

            // CancelMethod is optional; when it is unset the window still closes with the No or
            // Cancel result.
            _context.CancelMethod?.Invoke();
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(Output);
        }

        #endregion Methods
    }
}
