/*
 * Shows automation log events read from JSON files in one folder, narrowed by an inclusive date
 * range and a regex search. The constructor and the import command read every matching file into
 * one list. They then widen the date range to the oldest and newest events and filter. Refresh
 * rereads the files but keeps the date range the user chose. Changing any of the three filter
 * properties reruns the filter on the loaded list.
 */
using ElriZa.Robin.AssignToMatter.Commands;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using Prism.Commands;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Text.RegularExpressions;

namespace ElriZa.Robin.Logging
{
    public class LogViewerViewModel : BindableBase
    {
        private DateTime _startDate;
        public DateTime StartDate
        {
            get => _startDate;
            set
            {
                if (SetProperty(ref _startDate, value))
                {
                    UpdateFilter();
                }
            }
        }

        private DateTime _endDate;
        public DateTime EndDate
        {
            get => _endDate;
            set
            {
                if (SetProperty(ref _endDate, value))
                {
                    UpdateFilter();
                }
            }
        }

        private string _searchText;
        public string SearchText
        {
            get => _searchText;
            set
            {
                if (SetProperty(ref _searchText, value))
                {
                    UpdateFilter();
                }
            }
        }

        private List<AutomationLogEvent> _filteredLogEvents;
        public List<AutomationLogEvent> FilteredLogEvents
        {
            get => _filteredLogEvents;
            set => SetProperty(ref _filteredLogEvents, value);
        }

        private readonly ILogger _logger;
        private readonly ILeapPathService _leapPathService;
        private readonly string _automationLogsDirectory;
        private List<AutomationLogEvent> _allLogEvents;
        private string _selectedLogsDirectory;

        public LogViewerViewModel(ILeapPathService leapPathService)
        {
            _logger = LoggerFactory.Create<LogViewerViewModel>();
            _leapPathService = leapPathService;
            _allLogEvents = new List<AutomationLogEvent>();

            ImportLogsCommand = new DelegateCommand(ExecuteImportLogs);
            RefreshCommand = new DelegateCommand(ExecuteRefresh);
            CloseCommand = new RelayCommand<PrismBootstrappedWindow>(ExecuteClose);

            // Starts on the folder holding today's automation log; import can point the viewer at
            // another folder, while the dialog always opens here.
            _automationLogsDirectory = _selectedLogsDirectory = Path.GetDirectoryName(_leapPathService.AutomationLogsTodayPath);

            LoadEntries();
            ResetStartAndEndDate();
            UpdateFilter();
        }

        public DelegateCommand ImportLogsCommand { get; private set; }

        public DelegateCommand RefreshCommand { get; private set; }

        public RelayCommand<PrismBootstrappedWindow> CloseCommand { get; private set; }

        private void LoadEntries()
        {
            _allLogEvents.Clear();
            List<string> validLogPaths = GetValidLogPaths();
            foreach (string logPath in validLogPaths)
            {
                try
                {
                    // A file that fails to read is logged and skipped, so the events from the
                    // other files still load.
                    _allLogEvents.AddRange(LeapLoggerUtil.GetLogEvent(logPath));
                }
                catch (Exception ex) 
                {
                    _logger.Error(ex, null);
                    continue;
                }
            }
        }

        private List<string> GetValidLogPaths()
        {
            // Only the folder's top level is searched. The name prefix check is case-sensitive,
            // but the extension is lowered first: "AutomationLog.JSON" passes,
            // "automationLog.json" does not.
            return Directory.GetFiles(_selectedLogsDirectory)
                .Where(f => Path.GetFileName(f).StartsWith("Automation")
                    && Path.GetExtension(f).ToLower().Equals(".json"))
                .ToList();
        }

        private void UpdateFilter()
        {
            var filtered = _allLogEvents;

            // ToList always builds a new list, so FilteredLogEvents never shares the list that
            // LoadEntries clears.
            filtered = filtered.Where(l => l.TimeStamp >= _startDate && l.TimeStamp <= _endDate).ToList();

            if (!string.IsNullOrEmpty(_searchText))
            {
                try
                {
                    // The search text is a case-insensitive regex tested against the message and
                    // the string form of each property value; one match in either keeps the event.
                    filtered = filtered.Where(l => Regex.Match(l.Message, _searchText, RegexOptions.IgnoreCase).Success ||
                        l.Properties.Values.Any(v => Regex.Match(v.ToString(), _searchText, RegexOptions.IgnoreCase).Success))
                        .ToList();
                }
                catch (ArgumentException)
                {
                    // An incomplete pattern leaves only the date range applied until it is valid.
                }
            }

            FilteredLogEvents = filtered;
        }

        #region Commands

        private void ExecuteImportLogs()
        {
            using (var folderDialog = new FolderBrowserDialog())
            {
                // On cancel nothing is reloaded and the current folder, range and search stay as
                // they were.
                folderDialog.SelectedPath = _automationLogsDirectory;
                if (folderDialog.ShowDialog() == DialogResult.OK)
                {
                    _selectedLogsDirectory = folderDialog.SelectedPath;
                    LoadEntries();
                    ResetStartAndEndDate();
                    UpdateFilter();
                }
            }
        }

        private void ExecuteRefresh()
        {
            // Going through the setter filters the old entries once; the files are then reread and
            // filtered again. The dates are not reset, so with an end of 17:30 a new 18:00 entry
            // stays hidden until an import.
            SearchText = string.Empty;
            LoadEntries();
            UpdateFilter();
        }

        private void ExecuteClose(PrismBootstrappedWindow window)
        {
            window?.Close();
        }

        #endregion

        /// <summary>
        /// Writes the backing fields rather than the setters, so no filter runs with only one bound
        /// updated; callers filter afterwards.
        /// </summary>
        private void ResetStartAndEndDate()
        {
            if (_allLogEvents.Count > 0)
            {
                // With events at 09:00 and 17:30, the range becomes 09:00 to 17:30 and the
                // inclusive filter shows all of them.
                _startDate = _allLogEvents.Min(e => e.TimeStamp);
                _endDate = _allLogEvents.Max(e => e.TimeStamp);
            }
            else
            {
                // With no events both bounds are the same instant.
                _startDate = DateTime.Now;
                _endDate = DateTime.Now;
            }
            RaisePropertyChanged(nameof(StartDate));
            RaisePropertyChanged(nameof(EndDate));
        }
    }
}
