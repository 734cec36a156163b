/*
 * Backs a dialog that moves a chosen critical date forward or back by a count of days, business
 * days, weeks, months or years. The constructor fills the interval and direction lists from their
 * enums and calls Init. Init picks a date format from the server location, lists the critical
 * dates from the context XML, restores direction, offset, interval and date from saved XML when
 * there is any, and runs PerformCalculation once. OK packs the result into Output with a
 * LEAPCriticalDate element and publishes CloseWindowEvent with true; Cancel publishes false
 * without setting Output.
 */
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml.Linq;
using ElriZa.Content.Models;
namespace ElriZa.Robin.CriticalDateCalculator
{
    public class CriticalDateCalculatorWindowViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;
        /// <summary>
        /// Day-first format, used for AU and for any server location without its own case.
        /// </summary>
        private const string LEAP_DATE_FORMAT = "dd/MM/yyyy";
        private const string LEAP_DATE_FORMAT_US = "M/d/yyyy";
        private const string LEAP_DATE_FORMAT_CA = "M/d/yyyy";
        private const string LEAP_DATE_FORMAT_UK = "dd/MM/yyyy";
        private int _offset;
        private List<LEAPDateIntervals> _dateIntervals;
        private LEAPDateIntervals _selectedDateInterval;
        private List<DateDirection> _dateDirections;
        private DateDirection _selectedDateDirection;
        private List<string> _criticalDates;
        private string _selectedCriticalDate;
        private string _selectedCriticalDateValue;
        private DateTime _resultDate;
        private string _resultDateText;
        private string _dateFormat;
        /// <summary>
        /// The critical date element matched by PerformCalculation; it is null when no entry has
        /// the selected name.
        /// </summary>
        private XElement _criticalDateXml;

        public DelegateCommand OkCommand { get; private set; }

        public DelegateCommand CancelCommand { get; private set; }

        public CriticalDateCalculatorWindowViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            _context = context;
            _dateIntervals = Enum.GetValues(typeof(LEAPDateIntervals)).Cast<LEAPDateIntervals>().ToList();
            _dateDirections = Enum.GetValues(typeof(DateDirection)).Cast<DateDirection>().ToList();

            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);

            Init();
        }

        /// <summary>
        /// Stays null until OK runs, so it is still null after Cancel.
        /// </summary>
        public CriticalDateCalculatorOutput Output { get; set; }
        public int Offset
        {
            get { return _offset; }
            set { SetProperty(ref _offset, value); }
        }
        public List<LEAPDateIntervals> DateIntervals
        {
            get { return _dateIntervals; }
            set { SetProperty(ref _dateIntervals, value); }
        }
        public LEAPDateIntervals SelectedDateInterval
        {
            get { return _selectedDateInterval; }
            set { SetProperty(ref _selectedDateInterval, value); }
        }
        public List<DateDirection> DateDirections
        {
            get { return _dateDirections; }
            set { SetProperty(ref _dateDirections, value); }
        }
        public DateDirection SelectedDateDirection
        {
            get { return _selectedDateDirection; }
            set { SetProperty(ref _selectedDateDirection, value); }
        }
        public List<string> CriticalDates
        {
            get { return _criticalDates; }
            set { SetProperty(ref _criticalDates, value); }
        }
        public string SelectedCriticalDate
        {
            get { return _selectedCriticalDate; }
            set { SetProperty(ref _selectedCriticalDate, value); }
        }

        public string SelectedCriticalDateValue
        {
            get { return _selectedCriticalDateValue; }
            set { SetProperty(ref _selectedCriticalDateValue, value); }
        }

        public DateTime ResultDate
        {
            get { return _resultDate; }
            set
            {
                SetProperty(ref _resultDate, value);
                // Keeps the text in step with the date using the current DateFormat. Changing
                // DateFormat later does not refresh this text.
                ResultDateText = _resultDate.ToString(DateFormat);
            }
        }

        public string ResultDateText
        {
            get { return _resultDateText; }
            set { SetProperty(ref _resultDateText, value); }
        }

        public string DateFormat
        {
            get { return _dateFormat; }
            set { SetProperty(ref _dateFormat, value); }
        }

        public XElement CriticalDateXml
        {
            get { return _criticalDateXml; }
            set { SetProperty(ref _criticalDateXml, value); }
        }
        private void ExecuteOkCommand()
        {
            Output = new CriticalDateCalculatorOutput();
            Output.ResultDate = ResultDate;

            Output.CriticalDateXml = new XElement("LEAPCriticalDate");
            Output.CriticalDateXml.Add(new XElement("Interval", SelectedDateInterval.GetDescription()));
            // Direction is folded into the sign: Offset 3 with Before is stored as -3, which
            // LoadSavedXML turns back into Before and 3.
            int offset = (SelectedDateDirection == DateDirection.Before) ? -Offset : Offset;
            Output.CriticalDateXml.Add(new XElement("Offset", offset));
            // Nests the selected critical date element. When that element is null, XElement.Add
            // ignores it and no date is written.
            Output.CriticalDateXml.Add(CriticalDateXml);

            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        private void ExecuteCancelCommand()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        private void Init()
        {
            // The format is set first so every date formatted later uses it. The list loads before
            // the saved XML, so a saved selection overrides the default of the first entry.
            SetDateFormat();

            LoadCriticalDates();
            if (_context.SavedXML != null)
            {
                LoadSavedXML();
            }
            PerformCalculation();
        }

        private void SetDateFormat()
        {
            // AU and unmatched locations get day-first with leading zeros; US and CA get
            // month-first without leading zeros.
            switch (_context.ServerLocation)
            {
                case ServerLocation.AU:
                    DateFormat = LEAP_DATE_FORMAT;
                    break;
                case ServerLocation.US:
                    DateFormat = LEAP_DATE_FORMAT_US;
                    break;
                case ServerLocation.CA:
                    DateFormat = LEAP_DATE_FORMAT_CA;
                    break;
                default:
                    DateFormat = LEAP_DATE_FORMAT;
                    break;
            }
        }
        private void LoadCriticalDates()
        {
            CriticalDates = new List<string>();
            // Each entry is listed by its DisplayName, falling back to its Name. Entries with
            // neither are left out, so the list can be shorter than the XML.
            _context.CriticalDatesXML.ForEach(dateXml =>
            {
                if (!string.IsNullOrEmpty(dateXml.Element("DisplayName")?.Value))
                {
                    CriticalDates.Add(dateXml.Element("DisplayName")?.Value);
                }
                else if (!string.IsNullOrEmpty(dateXml.Element("Name")?.Value))
                {
                    CriticalDates.Add(dateXml.Element("Name")?.Value);
                }
            });
            SelectedCriticalDate = CriticalDates.FirstOrDefault();
        }

        private void LoadSavedXML()
        {
            // The saved Offset is signed; an absent element or text that is not a number throws
            // here.
            int offset = int.Parse(_context.SavedXML.Element("Offset").Value);
            SelectedDateDirection = offset < 0 ? DateDirection.Before : DateDirection.After;
            // The sign picks the direction and the magnitude fills Offset: -5 gives Before and 5,
            // while 0 gives After and 0.
            Offset = offset < 0 ? -offset : offset;
            var interval = _context.SavedXML.Element("Interval").Value;
            if (!string.IsNullOrEmpty(interval))
            {
                // Interval is stored as the enum's description text (see ExecuteOkCommand), so it
                // is mapped back by description.
                SelectedDateInterval = ElriZa.Robin.Extensions.EnumExtensions.GetValueFromDescription<LEAPDateIntervals>(interval);
            }
            // The saved date is selected again with the same DisplayName-then-Name preference used
            // to build the list, so it matches how entries were named there.
            var dateElement = _context.SavedXML.Element("CriticalDate");
            if (dateElement != null)
            {
                if (!string.IsNullOrEmpty(dateElement.Element("DisplayName")?.Value))
                {
                    SelectedCriticalDate = dateElement.Element("DisplayName")?.Value;
                }
                else if (!string.IsNullOrEmpty(dateElement.Element("Name")?.Value))
                {
                    SelectedCriticalDate = dateElement.Element("Name")?.Value;
                }
            }
        }

        public void PerformCalculation()
        {
            int offset = Offset;
            // Cleared first so that a date with no Value shows blank; ResultDate then keeps its
            // earlier value.
            SelectedCriticalDateValue = "";
            if (SelectedDateDirection.Equals(DateDirection.Before))
            {
                offset *= -1;
            }
            // The lookup tries DisplayName and then Name, mirroring LoadCriticalDates, so an entry
            // listed by its DisplayName is found on the first pass.
            var criticalDateElement = _context.CriticalDatesXML.Where(dXml => dXml.Element("DisplayName")?.Value == SelectedCriticalDate).FirstOrDefault();
            if (criticalDateElement == null)
            {
                criticalDateElement = _context.CriticalDatesXML.Where(dXml => dXml.Element("Name")?.Value == SelectedCriticalDate).FirstOrDefault();
            }
            CriticalDateXml = criticalDateElement;
            if (!string.IsNullOrEmpty(criticalDateElement?.Element("Value")?.Value))
            {
             
                // Convert.ToDateTime parses with the current culture, not with DateFormat.
                DateTime criticalDate = Convert.ToDateTime(criticalDateElement.Element("Value")?.Value); ;
                SelectedCriticalDateValue = criticalDate.ToString(DateFormat);
                ResultDate= CalculateDate(offset, criticalDate);
            }
        }
        /// <summary>
        /// Moves the date by offset units of the selected interval, and an interval with no case
        /// leaves it unchanged. Example: Weeks with -2 subtracts 14 days. Months with 1 from the
        /// 31st lands on the last day of a shorter next month.
        /// </summary>
        private DateTime CalculateDate(int offset,DateTime criticalDate)
        {
            DateTime resultDate = criticalDate;
            switch (SelectedDateInterval)
            {
                case LEAPDateIntervals.Days:
                    resultDate = resultDate.AddDays(offset);
                    break;
                case LEAPDateIntervals.BusinessDays:
                    resultDate = CalculateBusinessDays(criticalDate, offset);
                    break;
                case LEAPDateIntervals.Weeks:
                    resultDate = resultDate.AddDays(offset * 7);
                    break;
                case LEAPDateIntervals.Months:
                    resultDate = resultDate.AddMonths(offset);
                    break;
                case LEAPDateIntervals.Years:
                    resultDate = resultDate.AddYears(offset);
                    break;
            }
            return resultDate;
        }

        /// <summary>
        /// Steps one calendar day at a time in the direction of the offset and counts only days
        /// that are not Saturday or Sunday. It stops when the count reaches the size of the offset,
        /// and the base date itself is never counted. From a Friday, 1 passes Saturday and Sunday
        /// and lands on Monday, and -1 lands on Thursday. An offset of 0 returns the base date even
        /// when it falls on a weekend.
        /// </summary>
        private DateTime CalculateBusinessDays(DateTime baseDate, int offset)
        {

            DateTime result = baseDate;
            int i = 1;

            int workDaysToAdd = offset > 0 ? offset : -offset;
            int direction = offset > 0 ? 1 : -1;
            while (i <= workDaysToAdd)
            {
                result = result.AddDays(direction);

                if (result.DayOfWeek != DayOfWeek.Saturday && result.DayOfWeek != DayOfWeek.Sunday)
                    i++;

            }
            return result;
        }
    }
}
