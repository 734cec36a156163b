/*
 * Drives the check-fields progress window. StartCheckFields runs four repair passes in order on
 * background tasks against the context's current document: empty matter field mappings, field
 * bindings, table field bindings and conditional field bindings, moving ProgressValue to 10, 30,
 * 50 and 100. The changed field names from the last three passes are merged into Output, and
 * custom XML is cleaned up when any name changed. CancelCommand cancels a shared token that each
 * pass checks before it starts.
 */
using ElriZa.Content.Contracts;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Utility;
using ElriZa.Services.DI;
using ElriZa.Services.FixFieldBindings;
using ElriZa.Services.Logging;
using Prism.Commands;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Media.Imaging;

namespace ElriZa.Robin.CheckFields
{
    public class CheckFieldsWindowViewModel : BindableBase
    {
        private readonly IContext _context;
        /// <summary>
        /// There is one token source per view model, and once cancelled it stays cancelled, so a
        /// second StartCheckFields call on the same instance stops at its first check.
        /// </summary>
        private readonly CancellationTokenSource _cancellationTokenSource;
        private int _progressMaximum = 100;
        private readonly ILogger _logger;
        private int _progressValue;
        private string _progressText;
        private string _title;
        private string _buttonCancelText;

        /// <summary>
        /// Read by the caller after the run; ChangedFields is set only when all four passes finish.
        /// </summary>
        private CheckFieldsOutput _output = new CheckFieldsOutput();
        public DelegateCommand CancelCommand { get; private set; }

        public CheckFieldsWindowViewModel(IContext context)
        {
            _context = context;
            WindowIcon = ImageUtil.ConvertToBitmapImage(context.WindowIcon);
            Title = LocalisationUtils.GetResource("checkFieldsWindow_Title");
            ButtonCancelText = LocalisationUtils.GetResource("customMessageBox_CancelCommand_Label");

            _cancellationTokenSource = new CancellationTokenSource();
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            _logger = LoggerFactory.Create<CheckFieldsWindowViewModel>();
        }


        public async Task StartCheckFields()
        {
                var ct = _cancellationTokenSource.Token;
                this.ProgressMaximum = 100;
                try
                {
                    // Each pass is awaited before the next starts, so the fixers never work on the
                    // document at the same time; passing ct to Task.Run also stops a pass that has
                    // not begun when cancel arrives.
                    await Task.Run(async () =>
                    {
                        ct.ThrowIfCancellationRequested();
                        ProgressText = LocalisationUtils.GetResource("checkFieldsWindow_EmptyMatterFieldsMapping_ProgressText");
                        await new EmptyFieldMappingFixer().FixEmptyMatterFieldMappings(_context.CurrentDocument, ct);
                        ProgressValue = 10;
                    }, ct);

                  


                    // Starts empty and is replaced inside the lambda; the await makes the
                    // assignment visible before the merge below.
                    var changedFields1 = new List<string>();
                        await Task.Run(async () =>
                        {
                            ct.ThrowIfCancellationRequested();
                            ProgressText = LocalisationUtils.GetResource("checkFieldsWindow_Fields_ProgressText");
                            changedFields1 = await new AlbeRelBindingsFixer().FixBinding(_context.CurrentDocument,
                                       _context.Region, _context.CurrencyCode, ct);
                            ProgressValue = 30;
                        }, ct);


                        var changedFields2 = new List<string>();
                        await Task.Run(async () =>
                        {

                            ct.ThrowIfCancellationRequested();
                            ProgressText = LocalisationUtils.GetResource("checkFieldsWindow_TableFields_ProgressText");
                            changedFields2 = await new LeapTableFieldsBindingsFixer().FixBinding(_context.CurrentDocument,
                                         _context.Region, _context.CurrencyCode, ct);

                            ProgressValue = 50;
                        }, ct);



                        var changedFields3 = new List<string>();
                        await Task.Run(async () =>
                        {
                            ct.ThrowIfCancellationRequested();
                            ProgressText = LocalisationUtils.GetResource("checkFieldsWindow_ConditionalFields_ProgressText");
                            changedFields3 = await new ConditionalFieldBindingFixer().FixBinding(_context.CurrentDocument,
                                       _context.Region, _context.CurrencyCode, ct);
                            ProgressValue = 100;
                        }, ct);

                        var changedFields = new List<string>();
                        // Concatenates the lists in pass order and drops duplicates; for example,
                        // [A, B], [B] and [] give [A, B].
                        changedFields = changedFields1.Concat(changedFields2).Concat(changedFields3).Distinct().ToList();
                        Output.ChangedFields = changedFields;

                        // Cleanup runs only when at least one binding changed; if nothing changed,
                        // the document's custom XML is left alone.
                        if (changedFields.Any())
                        {
                            ProgressText = LocalisationUtils.GetResource("checkFieldsWindow_CleanUpXMLs_ProgressText");
                            ServiceLocator.Resolve<ICustomXmlService>().CleanupUnreferencedCustomXml(_context.CurrentDocument.WordDocument);
                        }

                   }
                catch (OperationCanceledException exception)
                {
                    // Cancellation, whether from the command or from a fixer observing ct, ends
                    // the run at debug level and leaves Output.ChangedFields unset.
                    _logger.Debug(exception, "Check Fields cancelled.");
                }
                catch (Exception exception)
                {
                    // ProgressValue holds the value set by the last finished pass, so a failure in
                    // the table-field pass logs "failed at 30%".
                    _logger.Error(exception, $"{nameof(StartCheckFields)} failed at {ProgressValue}%");
                }
        }

        private void ExecuteCancelCommand()
        {
            ProgressText = LocalisationUtils.GetResource("checkFieldsWindow_Cancelling_ProgressText");
            // This only signals the token; the running pass stops when it next checks ct.
            _cancellationTokenSource.Cancel();
        }

        public BitmapImage WindowIcon { get; set; }
        public int ProgressMaximum { get => _progressMaximum; set => SetProperty(ref _progressMaximum, value); }
        public int ProgressValue { get => _progressValue; set => SetProperty(ref _progressValue, value); }
        public string ProgressText { get => _progressText; set => SetProperty(ref _progressText, value); }
        public string Title { get => _title; set => SetProperty(ref _title, value); }
        public string ButtonCancelText { get => _buttonCancelText; set => SetProperty(ref _buttonCancelText, value); }
        public CheckFieldsOutput Output { get => _output; set => SetProperty(ref _output, value); }
    }
}
