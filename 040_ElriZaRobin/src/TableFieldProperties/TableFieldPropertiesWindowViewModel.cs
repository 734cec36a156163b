/*
 * Backs the table field properties dialog. Init turns the context's zero-based start index and row
 * count into one-based text fields and an auto flag, then loads localised labels. OK validates the
 * text, builds Output, and publishes the close event with true; any exception is logged and shown
 * instead, leaving the dialog open. Cancel publishes false and leaves Output untouched.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ElriZa.Utilities;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using ElriZa.Robin.Common;
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.TableFieldProperties
{
    public class TableFieldPropertiesWindowViewModel : BindableBase
    {
        /// <summary>
        /// Shown in the row count box when the context asks for automatic rows.
        /// </summary>
        private const string DEFAULT_NUMBER_OF_ROWS = "5";
        readonly ILogger _logger;
        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;

        private string _numberOfRows;
        private bool _isNumOfRowsAuto;
        private string _startRowNumber;
        private string _headerText;
        private string _rowsCountLabel;
        private string _specifyLabel;
        private string _startingRowLabel;
        private string _cancelButtonLabel;
        private string _okButtonLabel;
        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }

        public TableFieldPropertiesWindowViewModel( IEventAggregator eventAggregator, IContext context)
        {
            _logger = LoggerFactory.Create<TableFieldPropertiesWindowViewModel>();
            _eventAggregator = eventAggregator;
            _context = context;
            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            Init();
        }

        public string NumberOfRows { get => _numberOfRows; set => SetProperty(ref _numberOfRows, value); }
        public bool IsNumOfRowsAuto { get => _isNumOfRowsAuto; set => SetProperty(ref _isNumOfRowsAuto, value); }
        public string StartRowNumber { get => _startRowNumber;set => SetProperty(ref _startRowNumber, value); }

        public string HeaderText { get => _headerText; set => SetProperty(ref _headerText, value); }
        public string RowsCountLabel { get => _rowsCountLabel; set => SetProperty(ref _rowsCountLabel, value); }
        public string SpecifyLabel { get => _specifyLabel; set => SetProperty(ref _specifyLabel, value); }
        public string StartingRowLabel { get => _startingRowLabel; set => SetProperty(ref _startingRowLabel, value); }
        public string CancelButtonLabel { get => _cancelButtonLabel; set => SetProperty(ref _cancelButtonLabel, value); }
        public string OKButtonLabel { get => _okButtonLabel; set => SetProperty(ref _okButtonLabel, value); }

        /// <summary>
        /// Stays null until OK succeeds, and is set before the close event is published so it is
        /// ready once the dialog closes.
        /// </summary>
        public TablePropertiesOutput Output { get; set; }
        void Init()
        {
            // Shows one-based numbers: a StartIndex of 0 becomes "1" and 4 becomes "5".
            StartRowNumber = (_context.StartIndex + 1).ToString();
            // Zero rows means automatic: NumRows 0 shows "5" with auto on, while NumRows 12 shows
            // "12" with auto off.
            IsNumOfRowsAuto = _context.NumRows == 0;
            NumberOfRows = IsNumOfRowsAuto ? DEFAULT_NUMBER_OF_ROWS : _context.NumRows.ToString();
            SetLocalisationResources();
        }

        private void ExecuteOkCommand()
        {
            try
            {
                // Throws ApplicationException with a localised message on bad input; the catch
                // below shows it, and the close event is never published.
                Validate();
                // Converts back to zero-based, so "8" gives StartIndex 7. With auto on, the text
                // box is ignored and 0 is stored, matching the context's convention. A number too
                // large for int throws here and is handled by the same catch.
                Output = new TablePropertiesOutput()
                {
                    StartIndex = int.Parse(StartRowNumber) - 1,
                    NumRows = IsNumOfRowsAuto ? 0 : int.Parse(NumberOfRows)
                };
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
            catch (Exception ex)
            {
              _logger.Error(ex);
              ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

       private void Validate()
        {
            // The row count is required only when auto is off. The checks run in order, so the
            // first one that fails decides the message.
            if (IsNumOfRowsAuto == false && string.IsNullOrEmpty(NumberOfRows))
            {
              throw new ApplicationException(LocalisationUtils.GetResource("messageBox_TableRowsValidation_Error"));
            }

            if (string.IsNullOrEmpty(StartRowNumber))
            {
              throw new ApplicationException(LocalisationUtils.GetResource("messageBox_TableStartRowNo_Error"));
            }

            // Row numbers are one-based, so "0" has no row to map to.
            if (StartRowNumber == "0")
            {
              throw new ApplicationException(LocalisationUtils.GetResource("messageBox_TableInvalidRowNo_Error"));
            }
        }


        private void ExecuteCancelCommand()
        {
            // False becomes the window's DialogResult.
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        private void SetLocalisationResources()
        {
            HeaderText = LocalisationUtils.GetResource("tableFieldPropertiesWindow_HeaderText_Label");
            RowsCountLabel = LocalisationUtils.GetResource("tableFieldPropertiesWindow_RowsCountText_Label");
            SpecifyLabel = LocalisationUtils.GetResource("tableFieldPropertiesWindow_SpecifyText_Label");
            StartingRowLabel = LocalisationUtils.GetResource("tableFieldPropertiesWindow_StartingRowText_Label");
            CancelButtonLabel = LocalisationUtils.GetResource("tableFieldPropertiesWindow_CancelButton_Label");
            OKButtonLabel = LocalisationUtils.GetResource("tableFieldPropertiesWindow_OKButton_Label");

        }
    }
}
