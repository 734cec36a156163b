/*
 * Runs an elapsed-time clock shown as hours, minutes and seconds text, with pause, resume, manual
 * edits, revert and a staff choice. A one-second DispatcherTimer adds to _elapsedTime and rewrites
 * the fields, while the shared IContext carries elapsed time, running flag, staff id and ribbon
 * action in and out. Changes go out on the event aggregator as TimerStateChangedEvent tagged
 * "Tab", AutoTimeActivityUpdatedEvent, TimerRestartCheckEvent and ValidateTimerValueEvent. An
 * incoming TimerStateChangedEvent is applied only when tagged "Ribbon", and RestartTimerEvent
 * reapplies a restarted time. Typed edits are checked after a two-second delay before being parsed
 * back into the clock.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using ElriZa.Robin.Common;
using ElriZa.Services;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using ElriZa.Services.Logging;
using ElriZa.Services.Contracts;
using System.Collections.Generic;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using System.Threading.Tasks;
using ElriZa.Services.DI;
using System.Reactive.Linq;
using static ElriZa.Services.EventAggregatorService;


namespace ElriZa.Robin.AutoTimeActivityProperties;

public class AutoTimeActivityUserControlViewModel : BindableBase
{
    private readonly IEventAggregator _eventAggregator;
    private readonly IContext _context;
    private readonly IStaffService _staffService;
    /// <summary>
    /// Ticks once a second on the UI thread. Each tick adds one second to _elapsedTime and
    /// refreshes the three display fields.
    /// </summary>
    private DispatcherTimer _timer;
    private TimeSpan _elapsedTime;
    /// <summary>
    /// The value the clock reverts to on cancel. It is taken from the context at start and replaced
    /// with the current time at every pause.
    /// </summary>
    private TimeSpan _originalElapsedTime;
    /// <summary>
    /// The staff id captured at start, so that cancel can restore the selection.
    /// </summary>
    private string _originalTimeRecordingStaffId;
    /// <summary>
    /// Read from the context at start. Only "Pause" and "Resume" change what Initialize does.
    /// </summary>
    private string _ribbonAction;
    private readonly ILogger _logger;
    /// <summary>
    /// While this is true, ValidateKeyUp returns false at once, so a second check cannot stack
    /// another error box during the delay after one has been shown.
    /// </summary>
    private bool _isValidationMessageDisplayed = false;
    private bool _isPaused;
    /// <summary>
    /// Set when the tab unloads. The next pause then reports IsManuallyPaused as false, and the
    /// next resume reports ElapsedTimeConfimed as false. Only the resume path clears it.
    /// </summary>
    private bool _isTabUnloadFired = false;
    public AutoTimeActivityUserControlOutput Output { get; set; }

    /// <summary>
    /// Subscriptions are made before Initialize runs. Initialize is async void, so the constructor
    /// returns before the staff list arrives, and everything after that await, including starting
    /// the clock, happens later.
    /// </summary>
    public AutoTimeActivityUserControlViewModel(IContext context)
    {

        _eventAggregator = EventAggregatorService.Instance;
        _context = context;
        _timer = new DispatcherTimer
        {
            Interval = TimeSpan.FromSeconds(1)
        };
        _timer.Tick += (sender, e) => UpdateElapsedTime();
        _staffService = ServiceLocator.Resolve<IStaffService>();




        PauseCommand = new DelegateCommand(ExecutePauseTimerCommand);
        ResumeChangesCommand = new DelegateCommand(ExecuteResumeChangesCommand);
        CancelChangesCommand = new DelegateCommand(ExecuteCancelChangesCommand);
        KeyUpCommand = new DelegateCommand(ExecuteKeyUpCommand);
        LostFocusCommand = new DelegateCommand(ExecuteLostFocusCommand);
        StaffSelectionChangeCommand = new DelegateCommand(ExecuteStaffSelectionChangeCommand);
        TabUnloadCommand = new DelegateCommand(ExecuteTabUnloadCommand);
        _eventAggregator.GetEvent<TimerStateChangedEvent>().Subscribe(HandleTimerStateChangedEvent);
        _eventAggregator.GetEvent<RestartTimerEvent>().Subscribe(HandleTimerRestartedEvent);
        _logger = LoggerFactory.Create<AutoTimeActivityUserControlViewModel>();
        Initialize();
    }

    #region Binding Properties

    /// <summary>
    /// These texts stay on screen until Initialize reaches UpdateTimerValue after the staff list
    /// has loaded.
    /// </summary>
    private string _hours = "0";
    public string Hours
    {
        get { return _hours; }
        set { SetProperty(ref _hours, value); }
    }

    private string _minutes = "1";
    public string Minutes
    {
        get { return _minutes; }
        set { SetProperty(ref _minutes, value); }
    }

    private string _seconds = "22";
    public string Seconds
    {
        get { return _seconds; }
        set { SetProperty(ref _seconds, value); }
    }

    private bool _isPauseButtonVisible = true;
    public bool IsPauseButtonVisible
    {
        get { return _isPauseButtonVisible; }
        set { SetProperty(ref _isPauseButtonVisible, value); }
    }

    private bool _showResumeButton;
    public bool ShowResumeButton
    {
        get { return _showResumeButton; }
        set { SetProperty(ref _showResumeButton, value); }
    }

    private bool _showCancelButton;
    public bool ShowCancelButton
    {
        get { return _showCancelButton; }
        set { SetProperty(ref _showCancelButton, value); }
    }
    #endregion

    #region Binding Commands

    private async void Initialize()
    {
        SetLocalisationResources();
        StaffList = await _staffService.GetActiveStaffList(_context.AccessToken);
        TimeRecordingStaffId = _context.TimeRecordingStaffId;
        _originalTimeRecordingStaffId = _context.TimeRecordingStaffId;
        _elapsedTime = _context.TimeElapsed;
        _originalElapsedTime = _context.OriginalElapsedTimeWhenPaused;
        _ribbonAction = _context.RibbonAction;
        _context.IsInitiallyPausedFromRibbon = false;
        ShowCancelButton = false;
        UpdateTimerValue();
        // A stopped clock or a ribbon "Pause" leaves the clock stopped with Resume shown, and a
        // "Pause" also runs the full pause path so that its events go out. Otherwise the clock
        // runs, and a ribbon "Resume" first runs the resume path to publish the current time.
        if (!_context.IsTimerRunning || _ribbonAction == "Pause")
        {
            if (_ribbonAction == "Pause")
            {
                ExecutePauseTimerCommand();
            }
            _timer.Stop();
            IsPauseButtonVisible = false;
            ShowResumeButton = true;
        }
        else
        {
            if (_ribbonAction == "Resume")
            {
                ExecuteResumeChangesCommand();
            }
            _timer.Start();
            IsPauseButtonVisible = true;
            ShowResumeButton = false;
        }
        // StaffList and TimeRecordingStaffId are plain auto-properties that raise no change notice
        // themselves, so the view is told here.
        RaisePropertyChanged(nameof(StaffList));
        RaisePropertyChanged(nameof(TimeRecordingStaffId));
    }

    private string _titleResource;
    private string _resumeResource;
    private string _staffResource;
    private string _timeResource;
    private string _pauseResource;
    private string _revertResource;
    private string _selectStaffResource;
    public string TitleResource
    {
        get { return _titleResource; }
        set { SetProperty(ref _titleResource, value); }
    }
    public string ResumeResource
    {
        get { return _resumeResource; }
        set { SetProperty(ref _resumeResource, value); }
    }
    public string StaffResource
    {
        get { return _staffResource; }
        set { SetProperty(ref _staffResource, value); }
    }
    public string TimeResource
    {
        get { return _timeResource; }
        set { SetProperty(ref _timeResource, value); }
    }
    public string PauseResource
    {
        get { return _pauseResource; }
        set { SetProperty(ref _pauseResource, value); }
    }
    public string RevertResource
    {
        get { return _revertResource; }
        set { SetProperty(ref _revertResource, value); }
    }
    public string SelectStaffResource
    {
        get { return _selectStaffResource; }
        set { SetProperty(ref _selectStaffResource, value); }
    }

    private void SetLocalisationResources()
    {
        TitleResource = LocalisationUtils.GetResource("autoTimeActivityUserControl_Title");
        ResumeResource = LocalisationUtils.GetResource("autoTimeActivityUserControl_BtnResume_Label");
        StaffResource = LocalisationUtils.GetResource("autoTimeActivityUserControl_TxtStaff_Label");
        TimeResource = LocalisationUtils.GetResource("autoTimeActivityUserControl_TxtTime_Label");
        PauseResource = LocalisationUtils.GetResource("autoTimeActivityUserControl_BtnPause_Label");
        RevertResource = LocalisationUtils.GetResource("autoTimeActivityUserControl_BtnCancelChanges_Tooltip");
        SelectStaffResource = LocalisationUtils.GetResource("autoTimeActivityUserControl_StaffComboBoxPlaceholder_Label");
    }
    private void UpdateElapsedTime()
    {
        _elapsedTime = _elapsedTime.Add(TimeSpan.FromSeconds(1));
        UpdateTimerValue();
    }

    private void UpdateTimerValue()
    {
        // Days are folded into hours so the clock never wraps at 24. For example, 1 day, 2 hours,
        // 5 minutes and 3 seconds shows as 26, 05, 03. D2 pads to two digits but does not
        // truncate, so 100 hours shows as 100.
        Hours = (_elapsedTime.Hours + (_elapsedTime.Days * 24)).ToString("D2");
        Minutes = _elapsedTime.Minutes.ToString("D2");
        Seconds = _elapsedTime.Seconds.ToString("D2");
    }

    public async void ExecuteKeyUpCommand()
    {
        ShowCancelButton = true;
        // The clock stands still while the user types, or its ticks would overwrite the fields.
        _timer.Stop();
        // Waits two seconds after a key is released and then validates. Afterwards the clock runs
        // again only if the context still marks it as running.
        await Task.Delay(2000);
        bool isValidated = await ValidateKeyUp();
        if (_context.IsTimerRunning) _timer.Start();
        if (isValidated)
        {
            // TimeSpan normalises out-of-range parts, so fields 0, 90, 0 become 1:30:00.
            _elapsedTime = new TimeSpan(int.Parse(Hours), int.Parse(Minutes), int.Parse(Seconds));
            _context.TimeElapsed = _elapsedTime;
            // Only a paused clock republishes the edited time here. A running clock simply keeps
            // counting from the edited value.
            if (_isPaused)
            {
                _eventAggregator.GetEvent<AutoTimeActivityUpdatedEvent>().Publish(new AutoTimeActivityUserControlOutput
                {
                    TimeElapsed = _elapsedTime,
                    OriginalElapsedTimeWhenPaused = _originalElapsedTime,
                    TimeRecordingStaffId = TimeRecordingStaffId,
                    IsTimerRunning = _context.IsTimerRunning,
                    ElapsedTimeConfimed = false
                });
                _eventAggregator.GetEvent<TimerRestartCheckEvent>().Publish(new TimerRestartPayload
                {
                    IsTimerRunning = false,
                    TimerLastUpdatedAt = DateTime.Now
                });
            }
        }
    }

    /// <summary>
    /// Waits two seconds and then validates. The result is dropped, but ValidateKeyUp still
    /// publishes ValidateTimerValueEvent whether the fields pass or fail.
    /// </summary>
    public async void ExecuteLostFocusCommand()
    {
        await Task.Delay(2000);
        await ValidateKeyUp();
    }
    /// <summary>
    /// Settles the clock through the usual resume or pause path, chosen by the context's running
    /// flag, with _isTabUnloadFired marking the published state as coming from the unload.
    /// </summary>
    public void ExecuteTabUnloadCommand()
    {
        _isTabUnloadFired = true;
        if (_context.IsTimerRunning)
        {
            ExecuteResumeChangesCommand();
        }
        else
        {
            ExecutePauseTimerCommand();
        }
    }
    /// <summary>
    /// Stores the current elapsed time in the context and publishes it, with the selected staff id,
    /// as unconfirmed. No original paused time is sent here, and the payload is kept in Output.
    /// </summary>
    public void ExecuteStaffSelectionChangeCommand()
    {


        _context.TimeElapsed = _elapsedTime;

        Output = new AutoTimeActivityUserControlOutput
        {
            TimeElapsed = _elapsedTime,
            TimeRecordingStaffId = TimeRecordingStaffId,
            IsTimerRunning = _context.IsTimerRunning,
            ElapsedTimeConfimed = false
        };
        _eventAggregator.GetEvent<AutoTimeActivityUpdatedEvent>().Publish(Output);
    }

    /// <summary>
    /// Freezes the clock and records the current time as the revert point for cancel. It then
    /// announces the pause from the tab and publishes a restart check marked as not running.
    /// </summary>
    public void ExecutePauseTimerCommand()
    {
        _timer.Stop();
        _context.IsTimerRunning = false;
        _originalElapsedTime = _elapsedTime;
        _isPaused = true;
        ShowResumeButton = true;
        IsPauseButtonVisible = false;
        RaisePropertyChanged(nameof(ShowResumeButton));
        RaisePropertyChanged(nameof(IsPauseButtonVisible));
        _eventAggregator.GetEvent<TimerStateChangedEvent>().Publish(new TimerStateChangedPayload
        {
            IsTimerRunning = false,
            Source = "Tab",
            ElapsedTime = _elapsedTime,
            IsTimerInCancelState = false,
            IsManuallyPaused = !_isTabUnloadFired,
            OriginalElapsedTimeWhenPaused = _originalElapsedTime
        });
        _eventAggregator.GetEvent<TimerRestartCheckEvent>().Publish(new TimerRestartPayload
        {
            IsTimerRunning = false,
            TimerLastUpdatedAt = DateTime.Now
        });
    }

    private void ExecuteResumeChangesCommand()
    {
        // Blank fields become "00" and single digits gain a leading zero, so "5" becomes "05".
        // Longer text is left as it is before parsing.
        Hours = ValidateTimeInput(Hours);
        Minutes = ValidateTimeInput(Minutes);
        Seconds = ValidateTimeInput(Seconds);
        _elapsedTime = new TimeSpan(int.Parse(Hours), int.Parse(Minutes), int.Parse(Seconds));
        _context.TimeElapsed = _elapsedTime;
        _isPaused = false;
        // ResetUIState starts the clock and sets the context's running flag, so the state
        // published next always reports a running timer.
        ResetUIState();
        _eventAggregator.GetEvent<TimerStateChangedEvent>().Publish(new TimerStateChangedPayload
        {
            IsTimerRunning = (_context.IsTimerRunning),
            Source = "Tab",
            IsTimerInCancelState = false,
            IsManuallyPaused = false,
            ElapsedTime = _elapsedTime
        });

        _eventAggregator.GetEvent<AutoTimeActivityUpdatedEvent>().Publish(new AutoTimeActivityUserControlOutput
        {
            TimeElapsed = _elapsedTime,
            TimeRecordingStaffId = TimeRecordingStaffId,
            IsTimerRunning = _context.IsTimerRunning,
            ElapsedTimeConfimed = !_isTabUnloadFired
        });
        _isTabUnloadFired = false;
        _eventAggregator.GetEvent<ValidateTimerValueEvent>().Publish(true);
    }

    private void ExecuteCancelChangesCommand()
    {

        // Reverts to the time held at the last pause or at start, and to the staff chosen at
        // start. It then restarts the clock and announces a running timer in cancel state.
        _elapsedTime = _originalElapsedTime;
        UpdateTimerValue();
        TimeRecordingStaffId = _originalTimeRecordingStaffId;
        ResetUIState();

        _eventAggregator.GetEvent<TimerStateChangedEvent>().Publish(new TimerStateChangedPayload
        {
            IsTimerRunning = true,
            Source = "Tab",
            IsTimerInCancelState = true,
            IsManuallyPaused = false,
            ElapsedTime = _elapsedTime
        });

        _eventAggregator.GetEvent<ValidateTimerValueEvent>().Publish(true);
    }

    public DelegateCommand KeyUpCommand { get; private set; }
    public DelegateCommand LostFocusCommand { get; private set; }
    public DelegateCommand StaffSelectionChangeCommand { get; private set; }
    public DelegateCommand PauseCommand { get; private set; }
    public DelegateCommand ResumeChangesCommand { get; private set; }
    public DelegateCommand CancelChangesCommand { get; private set; }
    public DelegateCommand TabUnloadCommand { get; private set; }
    #endregion

    #region Actions

    private void HandleTimerStateChangedEvent(TimerStateChangedPayload payload)
    {
        // Only ribbon-sourced changes are applied. This model's own republication carries Source
        // "Tab", so it is ignored when it comes back through the same subscription.
        if (payload.Source == "Ribbon")
        {
            if (payload.IsTimerRunning)
            {
                _timer.Start();
            }
            else
            {
                _timer.Stop();
            }
            _context.IsTimerRunning = payload.IsTimerRunning;
            _context.TimeElapsed = payload.ElapsedTime;
            _elapsedTime = payload.ElapsedTime;
            IsPauseButtonVisible = payload.IsTimerRunning;
            ShowResumeButton = !payload.IsTimerRunning;
            RaisePropertyChanged(nameof(IsPauseButtonVisible));
            RaisePropertyChanged(nameof(ShowResumeButton));
            // Echoes the ribbon change as a tab-sourced state plus a restart check, so other
            // listeners see it from the tab's side.
            _eventAggregator.GetEvent<TimerStateChangedEvent>().Publish(new TimerStateChangedPayload
            {
                IsTimerRunning = payload.IsTimerRunning,
                Source = "Tab",
                IsTimerInCancelState = false,
                IsManuallyPaused = payload.IsManuallyPaused,
                ElapsedTime = payload.ElapsedTime
            });
            _eventAggregator.GetEvent<TimerRestartCheckEvent>().Publish(new TimerRestartPayload
            {
                IsTimerRunning = payload.IsTimerRunning,
                TimerLastUpdatedAt = DateTime.Now
            });
        }
    }

    private void HandleTimerRestartedEvent(TimerRestartPayload payload)
    {
        // Ignored while the context marks the timer as initially paused from the ribbon, a mark
        // that Initialize clears. Otherwise the restarted time is shown and the resume path runs,
        // which starts the clock.
        if (!_context.IsInitiallyPausedFromRibbon)
        {
            _context.IsTimerRunning = payload.IsTimerRunning;
            _context.TimeElapsed = payload.ElapsedTime;
            _elapsedTime = _context.TimeElapsed;
            UpdateTimerValue();
            ExecuteResumeChangesCommand();
        }
    }
    /// <summary>
    /// SetProperty notifies only on a change, so the flags are raised again to refresh the view
    /// even when their values are unchanged. TimeRecordingStaffId has no notification of its own,
    /// which matters after cancel restores it.
    /// </summary>
    private void ResetUIState()
    {
        _timer.Start();
        _context.IsTimerRunning = true;
        ShowResumeButton = false;
        ShowCancelButton = false;
        IsPauseButtonVisible = true;
        RaisePropertyChanged(nameof(ShowResumeButton));
        RaisePropertyChanged(nameof(ShowCancelButton));
        RaisePropertyChanged(nameof(IsPauseButtonVisible));
        RaisePropertyChanged(nameof(TimeRecordingStaffId));
    }

    private string ValidateTimeInput(string timeValue)
    {
        return !string.IsNullOrWhiteSpace(timeValue) ? timeValue.PadLeft(2, '0') : "00";
    }
    #endregion
    #region Validations

    /// <summary>
    /// Returns true and publishes true when all three fields are non-blank. Otherwise Validate has
    /// already shown an error box, and after two more seconds the block flag is cleared and false
    /// is published.
    /// </summary>
    public async Task<bool> ValidateKeyUp()
    {
        if (_isValidationMessageDisplayed)
        {
            return false;
        }

        try
        {

            if (Validate())
            {
                _eventAggregator.GetEvent<ValidateTimerValueEvent>().Publish(true);
                return true;
            }
            await Task.Delay(2000);
            _isValidationMessageDisplayed = false;
            _eventAggregator.GetEvent<ValidateTimerValueEvent>().Publish(false);
            return false;
        }
        catch (Exception ex)
        {
            // Any exception here is logged and reported as invalid, and then the error box is
            // shown, which sets the block flag again.
            _logger.Error(ex);
            await Task.Delay(2000);
            _isValidationMessageDisplayed = false;
            _eventAggregator.GetEvent<ValidateTimerValueEvent>().Publish(false);
            ShowErrorMessageBox();
            return false;
        }
    }

    private void ShowErrorMessageBox()
    {
        _isValidationMessageDisplayed = true;

        CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
        {
            WindowTitle = LocalisationUtils.GetResource("customMessageBox_AutoTimerValidation_Title"),
            Message = LocalisationUtils.GetResource("customMessageBox_InvalidTimeFormat_Message"),
            Button = CustomMessageBoxButton.OK,
            Icon = MessageBoxImage.Error,
        });
    }
    /// <summary>
    /// Checks only that each field is non-blank, not that it holds digits or a value in range. A
    /// failure shows the error box and sets the block flag.
    /// </summary>
    public bool Validate()
    {
        if (string.IsNullOrWhiteSpace(Hours) || string.IsNullOrWhiteSpace(Minutes) || string.IsNullOrWhiteSpace(Seconds))
        {
            ShowErrorMessageBox();
            return false;
        }
        return true;
    }
    #endregion
    #region Properties

    public List<Staff> StaffList { get; set; }
    public string TimeRecordingStaffId { get; set; }

    #endregion
}

/// <summary>
/// A plain holder of the timer state that the tab and its host share through IContext.
/// </summary>
public class Context : IContext
{
    public string TimeRecordingStaffId { get; set; }
    public TimeSpan TimeElapsed { get; set; }
    public TimeSpan OriginalElapsedTimeWhenPaused { get; set; }
    public string AccessToken { get; set; }
    public bool IsTimerRunning { get; set; }
    public string RibbonAction { get; set; }
    public bool IsInitiallyPausedFromRibbon { get; set; }
}

/// <summary>
/// Carries the tab's elapsed time, staff id, running flag and whether the time counts as confirmed.
/// </summary>
public class AutoTimeActivityUpdatedEvent : PubSubEvent<AutoTimeActivityUserControlOutput>
{
}

public class RibbonButtonClickedEvent : PubSubEvent<RibbonActionPayload>
{
}

public class TimerRestartCheckEvent : PubSubEvent<TimerRestartPayload>
{
}

/// <summary>
/// True when the time fields passed validation, and false after a failed check.
/// </summary>
public class ValidateTimerValueEvent : PubSubEvent<bool>
{
}

public class TabClosedEvent : PubSubEvent<bool>
{
}

public class RibbonActionPayload
{
    public string Action { get; set; }
}
