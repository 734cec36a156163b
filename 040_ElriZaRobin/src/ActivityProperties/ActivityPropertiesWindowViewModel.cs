/*
 * View model for the activity dialog. It fills the staff list, staff id and hours, minutes and
 * seconds from the shared context. On OK it builds the output and publishes CloseWindowEvent with
 * true; Cancel publishes false. The window uses that value as its dialog result.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Services.Contracts;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;

namespace ElriZa.Robin.ActivityProperties
{
    public class ActivityPropertiesWindowViewModel : BindableBase
    {
		private readonly IEventAggregator _eventAggregator;
		private readonly IContext _context;
		readonly IStaffService staffService;

		public ActivityPropertiesOutput Output { get; set; }

		public DelegateCommand OkCommand { get; private set; }
		public DelegateCommand CancelCommand { get; private set; }
		public List<Staff> StaffList { get; set; }
		public string TimeRecordingStaffId { get; set; }

		/// <summary>
		/// The initial values here are overwritten by Initialize from the context.
		/// </summary>
		private int _hours = 0;
		public int Hours
		{
			get { return _hours; }
			set { SetProperty(ref _hours, value); }
		}

		private int _minutes = 1;
		public int Minutes
		{
			get { return _minutes; }
			set { SetProperty(ref _minutes, value); }
		}

		private int _seconds = 22;
		public int Seconds
		{
			get { return _seconds; }
			set { SetProperty(ref _seconds, value); }
		}

		public ActivityPropertiesWindowViewModel(IEventAggregator eventAggregator, IContext context)
		{
			_eventAggregator = eventAggregator;
			_context = context;
			staffService = Services.DI.ServiceLocator.Resolve<IStaffService>();
			OkCommand = new DelegateCommand(ExecuteOkCommand);
			CancelCommand = new DelegateCommand(ExecuteCancelCommand);
			Initialize();
            
        }

        private void Initialize()
		{
            // .Result blocks the constructing thread until the staff service returns, because
            // Initialize runs from the constructor.
            StaffList = staffService.GetActiveStaffList(_context.AccessToken).Result;
			TimeRecordingStaffId = _context.TimeRecordingStaffId;
			// Whole days fold into hours: 1 day 2:05:09 gives Hours 26, Minutes 5 and Seconds 9.
			Hours = _context.TimeElapsed.Days * 24 + _context.TimeElapsed.Hours;
			Minutes = _context.TimeElapsed.Minutes;
			Seconds= _context.TimeElapsed.Seconds;
        }

		public void ExecuteOkCommand()
		{
			if (Validate())
			{
				// Hours above 23 roll back into days: new TimeSpan(26, 5, 9) is 1 day 2:05:09.
				Output = new ActivityPropertiesOutput()
				{
					TimeElapsed = new TimeSpan(Hours, Minutes, Seconds),
					TimeRecordingStaffId = TimeRecordingStaffId,
				};
				_eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
			}

		}

		public bool Validate()
        {
			// An all-zero duration shows an error box and returns false. OK then publishes
			// nothing, so the window stays open.
			if (Hours == 0 && Minutes == 0 && Seconds == 0)
            {
				var message = new CustomMessageBoxInput()
				{
					WindowTitle = _context.WindowTitle,
					Message = LocalisationUtils.GetResource("customMessageBox_ActivityTime_Message"),
					Button = CustomMessageBoxButton.OK,
					Icon = System.Windows.MessageBoxImage.Error,
				};
				CustomMessageBoxWindow.ShowCustomMessageBox(message);
				return false;
            }
			return true;
		}

		public void ExecuteCancelCommand()
		{
			_eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
		}
	}
}
