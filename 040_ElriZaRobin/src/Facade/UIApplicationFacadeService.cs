/*
 * Opens the add-in's feature dialogs as modal WPF windows and hands their results back to callers.
 * Each method builds a new window from the caller's input, makes the host process's main window
 * its native owner through WindowInteropHelper, can run a caller callback, and then blocks in
 * ShowDialog. After the window closes, the result is read from the view model held in the window's
 * DataContext. Most methods return that result only when the dialog result is true and return null
 * otherwise. A few instead return a flag together with the edited item, or a Cancel action. The
 * address book preload and the user consent dialog run on their own background STA threads rather
 * than on the caller's thread.
 */
using ElriZa.Content.Models;
using ElriZa.Robin.AddressBook;
using ElriZa.Robin.ApplyContainer;
using ElriZa.Robin.AssignToMatter;
using ElriZa.Robin.CarbonCopy;
using ElriZa.Robin.CheckFields;
using ElriZa.Robin.ConditionalFields;
using ElriZa.Robin.Consent;
using ElriZa.Robin.CriticalDateCalculator;
using ElriZa.Robin.DeleteDocument;
using ElriZa.Robin.FieldProperties;
using ElriZa.Robin.FormatFields;
using ElriZa.Robin.ImportTemplate;
using ElriZa.Robin.InputParameter;
using ElriZa.Robin.ModifyPrecedent;
using ElriZa.Robin.MultiplePrint;
using ElriZa.Robin.OutlookShare;
using ElriZa.Robin.OverwriteOrDuplicate;
using ElriZa.Robin.Questions;
using ElriZa.Robin.Questions.AddEdit;
using ElriZa.Robin.RenameDocument;
using ElriZa.Robin.ReplaceReferences;
using ElriZa.Robin.Settings;
using ElriZa.Robin.ShareDocument;
using ElriZa.Robin.TableFieldProperties;
using ElriZa.Robin.TemplateData;
using ElriZa.Services.Logging;
using Prism.Regions;
using System;
using System.Diagnostics;
using System.Threading;
using System.Windows;
using System.Windows.Interop;
using XceedWindow = Xceed.Wpf.Toolkit.Window;

namespace ElriZa.Robin.Facade
{
    /// <summary>
    /// Holds no state besides the logger, and every call builds a fresh window, so no window or
    /// view model is reused between calls.
    /// </summary>
    public class UIApplicationFacadeService : IUIApplicationFacadeService
    {
        /// <summary>
        /// Only ShowOutlookShareDialog and the two address book methods write to this logger, all
        /// at debug level, including the exceptions they swallow.
        /// </summary>
        private readonly ILogger _logger;
        public UIApplicationFacadeService()
        {
            _logger = LoggerFactory.Create<UIApplicationFacadeService>();
        }

        /// <summary>
        /// Unlike most methods here, this one returns the view model's Output even when the dialog
        /// is not confirmed, but it clears MatterId first. A caller can tell cancel from confirm by
        /// a null MatterId. The callback runs after the owner is set and before ShowDialog blocks,
        /// which is the last point where the caller can act before the modal loop starts.
        /// </summary>
        public AssignToMatterOutput ShowAssignToMatterDialog(AssignToMatterInput assignToMatterInputParams, Action callBackAction = null)
        {
            var assignToMatterWindow = new AssignToMatterWindow(assignToMatterInputParams);

            var wih = new WindowInteropHelper(assignToMatterWindow);
            // Process.MainWindowHandle is the host's top-level native window, and setting it as
            // Owner keeps the WPF dialog above that window and modal to it. If the process has no
            // main window, the handle is zero and the dialog gets no owner.
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            if (callBackAction != null)
            {
                callBackAction();
            }

            // ShowDialog does not return until the window closes. Only a true value counts as
            // confirmation; false and null are both treated as cancel below.
            bool? result = assignToMatterWindow.ShowDialog();

            // The view model is read after the window has closed, so Output reflects whatever
            // state it held when the dialog ended.
            var vm = assignToMatterWindow.DataContext as AssignToMatterWindowViewModel;
            if (result != true)
            {
                vm.Output.MatterId = null;
            }

            return vm.Output;
        }

        /// <summary>
        /// Follows the common pattern: the optional callback runs just before the modal loop, and
        /// Output is returned only on confirmation; otherwise the method returns null.
        /// </summary>
        public ApplyContainerOutput ShowApplyContainerDialog(ApplyContainerInput applyContainerInput, Action callBackAction = null)
        {
            var applyContainerWindow = new ApplyContainerWindow(applyContainerInput);

            var wih = new WindowInteropHelper(applyContainerWindow);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            if (callBackAction != null)
            {
                callBackAction();
            }

            bool? result = applyContainerWindow.ShowDialog();

            // The DataContext is only inspected on confirmation, so a cancelled dialog never
            // touches the view model here.
            if (result == true)
            {
                var vm = applyContainerWindow.DataContext as ApplyContainerWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Has no callback hook; otherwise it matches the confirm-or-null pattern.
        /// </summary>
        public ReplaceReferencesOutput ShowReplaceReferencesDialog(ReplaceReferencesInput replaceReferencesInput)
        {
            var window = new ReplaceReferencesWindow(replaceReferencesInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();

            if (result == true)
            {
                var vm = window.DataContext as ReplaceReferencesWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        public MultiplePrintOutput ShowMultiplePrintDialog(MultiplePrintInput multiplePrintInput)
        {
            var window = new MultiplePrintWindow(multiplePrintInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();

            if (result == true)
            {
                var vm = window.DataContext as MultiplePrintWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Follows the same confirm-or-null pattern as the Show methods, although its name lacks
        /// the Show prefix.
        /// </summary>
        public FormatFieldsOutput FormatFieldsDialog(FormatFieldsInput formatFieldsInput)
        {
            var window = new FormatFieldsWindow(formatFieldsInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();

            if (result == true)
            {
                var vm = window.DataContext as FormatFieldsWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        public RenameDocumentOutput ShowRenameDocumentDialog(RenameDocumentInput renameDocInput)
        {
            RenameDocumentWindow window = new RenameDocumentWindow(renameDocInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();
            if (result == true)
            {
                var vm = window.DataContext as RenameDocumentWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns AttachDocumentOutputData rather than an Output property, typed as the
        /// IAttachDocumentOutput interface; on cancel it returns null.
        /// </summary>
        public IAttachDocumentOutput ShowOutlookShareDialog(AttachDocumentsInput attachDocumentsInput, Action callBackAction = null)
        {
            _logger.Debug("ShowOutlookShareDialog");
            AttachDocumentsWindow window = new AttachDocumentsWindow(attachDocumentsInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            if (callBackAction != null)
            {
                callBackAction();
            }

            bool? result = window.ShowDialog();

            if (result == true)
            {
                var vm = window.DataContext as AttachDocumentsWindowViewModel;
                return vm.AttachDocumentOutputData;
            }
            else
            {
                return null;
            }
        }

        public CarbonCopyOutput ShowCarbonCopyDialog(CarbonCopyInput carbonCopyInput, Action callbackAction = null)
        {
            var window = new CarbonCopyWindow(carbonCopyInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            if (callbackAction != null)
            {
                callbackAction();
            }

            bool? result = window.ShowDialog();

            if (result == true)
            {
                var vm = window.DataContext as CarbonCopyWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns nothing and discards the dialog result; the call simply returns once the window
        /// has closed.
        /// </summary>
        public void ShowInputParametersDialog(InputParameterInput inputParametersInput, Action callBackAction = null)
        {
            InputParameterWindow window = new InputParameterWindow(inputParametersInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            if (callBackAction != null)
            {
                callBackAction();
            }

            window.ShowDialog();
        }

        public ImportTemplateOutput ShowImportTemplateDialog(ImportTemplateInput importTemplateInput)
        {
            ImportTemplateWindow window = new ImportTemplateWindow(importTemplateInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();
            if (result == true)
            {
                var vm = window.DataContext as ImportTemplateWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the view model's Output whether or not the dialog was confirmed. The view model
        /// is captured before ShowDialog, so the same instance that the window edited is read
        /// afterwards.
        /// </summary>
        public Robin.Mapping.MappingOutput ShowMappingDialog(Mapping.MappingInput mappingInput)
        {
            var view = new Mapping.MappingWindow(mappingInput);

            var wih = new WindowInteropHelper(view);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            var vm = view.DataContext as Mapping.MappingWindowViewModel;
            view.ShowDialog();
            return vm.Output;
        }

        /// <summary>
        /// Convert.ToBoolean maps a null dialog result to false, so DialogResult is true only when
        /// the window confirmed. EditedItem is returned in every case, so callers must check
        /// DialogResult before using it.
        /// </summary>
        public AddEditQuestionWindowOutput ShowAddEditQuestionDialog(AddEditQuestionWindowInput addEditQuestionWindowInput)
        {
            var window = new AddEditQuestionWindow(addEditQuestionWindowInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            var vm = window.DataContext as AddEditQuestionWindowViewModel;
            var result = Convert.ToBoolean(window.ShowDialog());

            return new AddEditQuestionWindowOutput
            {
                DialogResult = result,
                EditedItem = vm.CurrentItem
            };
        }

        /// <summary>
        /// Reuses the question output type for groups and fills it the same way: the confirmed flag
        /// plus the view model's CurrentItem, whether confirmed or not.
        /// </summary>
        public AddEditQuestionWindowOutput ShowAddEditGroupDialog(AddEditQuestionWindowInput addEditQuestionWindowInput)
        {
            var window = new AddEditGroupWindow(addEditQuestionWindowInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            var vm = window.DataContext as AddEditGroupWindowViewModel;
            var result = Convert.ToBoolean(window.ShowDialog());

            return new AddEditQuestionWindowOutput
            {
                DialogResult = result,
                EditedItem = vm.CurrentItem
            };
        }

        /// <summary>
        /// Gives the caller only the boolean dialog result, read through Value on the nullable
        /// return of ShowDialog.
        /// </summary>
        public bool ShowCalculationDialog(Calculations.AddEdit.AddEditCalculationWindowInput addEditCalculationWindowInput)
        {
            var window = new Robin.Calculations.AddEditCalculationWindow(addEditCalculationWindowInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            return window.ShowDialog().Value;
        }

        /// <summary>
        /// Builds an address book window with null input and closes it at once without showing it,
        /// on a separate thread.
        /// </summary>
        public void PreLoadAddressBook()
        {
            try
            {
                //Thread Setting
                Thread thread = new Thread(() =>
                {
                    AddressBookWindow tempWindow = new AddressBookWindow(null);
                    tempWindow.Close();
                });
                // WPF windows can be created only on STA threads, so the apartment must be set
                // before Start. IsBackground lets the process exit without waiting for this
                // thread.
                thread.SetApartmentState(ApartmentState.STA);
                thread.IsBackground = true;
                thread.Start();
            }
            catch (Exception ex)
            {
                _logger.Debug(ex);
            }
        }

        /// <summary>
        /// Returns null in three cases: the input is null, the dialog is not confirmed, or an
        /// exception is thrown, which is logged at debug level and swallowed.
        /// </summary>
        public AddressBookOutput ShowAddressBookDialog(AddressBookInput addressBookInput)
        {
            AddressBookOutput outputData = null;
            try
            {
                AddressBookWindow window = new AddressBookWindow(addressBookInput);
                // With null input, the window is constructed but never owned or shown, which
                // matches how PreLoadAddressBook uses the same constructor.
                if (addressBookInput != null)
                {
                    var wih1 = new WindowInteropHelper(window);
                    wih1.Owner = Process.GetCurrentProcess().MainWindowHandle;


                    bool? result = window.ShowDialog();


                    if (result == true)
                    {
                        var vm = window.DataContext as AddressBookWindowViewModel;
                        outputData = vm.Output;
                    }
                }            
            }
            catch (Exception ex)
            {
                _logger.Debug(ex);
            }   
            return outputData;
        }


        /// <summary>
        /// Returns the message box's boolean dialog result directly, read through Value on the
        /// nullable return of ShowDialog.
        /// </summary>
        public bool ShowCustomMessageBox(Common.CustomMessageBox.CustomMessageBoxInput customMessageBoxInput)
        {
            var window = new Robin.Common.CustomMessageBox.CustomMessageBoxWindow(customMessageBoxInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            return window.ShowDialog().Value;
        }

        /// <summary>
        /// The view model is captured before the window opens, but its Output is returned only when
        /// the dialog is confirmed; otherwise the method returns null.
        /// </summary>
        public SettingsOutput ShowSettingsDialog(SettingsInput settingsInput)
        {
            var window = new SettingsWindow(settingsInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            var vm = window.DataContext as SettingsWindowViewModel;

            bool? result = window.ShowDialog();
            if (result == true)
            {
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// The consent window runs its own modal loop on a new background STA thread, so this
        /// method returns right after Start without waiting for the user. No owner is set on this
        /// window, and nothing from it is returned.
        /// </summary>
        public void ShowUserConsentDialog(UserConsentInput userConsentInput)
        {
            //Thread Setting
            Thread thread = new Thread(() =>
            {
                UserConsentWindow userConsentWindow = new UserConsentWindow(userConsentInput);
                var vm = userConsentWindow.DataContext as UserConsentWindowViewModel;
                userConsentWindow.ShowDialog();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
        }

        /// <summary>
        /// Same confirm-or-null pattern, with the view model captured before ShowDialog.
        /// </summary>
        public ActivityProperties.ActivityPropertiesOutput ShowActivityPropertiesDialog(ActivityProperties.ActivityPropertiesInput activityPropertiesInput)
        {
            var window = new Robin.ActivityProperties.ActivityPropertiesWindow(activityPropertiesInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            var vm = window.DataContext as ActivityProperties.ActivityPropertiesWindowViewModel;

            bool? result = window.ShowDialog();
            if (result == true)
            {
                return vm.Output;
            }
            else
            {
                return null;
            }
           
        }

        /// <summary>
        /// Shows the window modally and returns after it closes, without reading any result.
        /// </summary>
        public void ShowShareDocumentDialog(ShareDocumentInput shareDocInput)
        {
            ShareDocumentWindow window = new ShareDocumentWindow(shareDocInput);
            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            window.ShowDialog();
        }

        public ModifyPrecedentOutput ShowModifyPrecedentDialog(ModifyPrecedentInput modifyPrecedentInput)
        {
            var window = new ModifyPrecedentWindow(modifyPrecedentInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();

            if (result == true)
            {
                var vm = window.DataContext as ModifyPrecedentWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the table properties view model's Output on confirmation and null otherwise.
        /// </summary>
        public TablePropertiesOutput ShowTableProperties(TableFieldPropertiesInput tableFieldPropertiesInput)
        {
            var window = new TableFieldPropertiesWindow(tableFieldPropertiesInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            var vm = window.DataContext as TableFieldPropertiesWindowViewModel;

            bool? result = window.ShowDialog();

            if (result == true)
            {
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns nothing; any effect of the dialog must come from the window or the input object
        /// it was given.
        /// </summary>
        public void ShowFieldPropertiesDialog(FieldPropertiesInput fieldPropertiesInput)
        {
            var window = new FieldPropertiesWindow(fieldPropertiesInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            window.ShowDialog();
        }

        /// <summary>
        /// Returns the calculator's Output only when the dialog is confirmed; otherwise the method
        /// returns null.
        /// </summary>
        public CriticalDateCalculatorOutput ShowCriticalDateCalculatorDialog(CriticalDateCalculatorInput criticalDateCalculatorInput)
        {
            CriticalDateCalculatorWindow window = new CriticalDateCalculatorWindow(criticalDateCalculatorInput);
            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();

            if (result == true)
            {
                var vm = window.DataContext as CriticalDateCalculatorWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Follows the confirm-or-null pattern; a cancelled delete dialog yields null.
        /// </summary>
        public DeleteDocumentOutput ShowDeleteDocumentDialog(DeleteDocumentInput deleteDocInput)
        {
            DeleteDocumentWindow window = new DeleteDocumentWindow(deleteDocInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();
            if (result == true)
            {
                var vm = window.DataContext as DeleteDocumentWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Like the question dialogs, this returns the confirmed flag with the view model's Field
        /// in every case, so CurrentItem is filled even after cancel.
        /// </summary>
        public AddEditConditionalFieldOutput ShowAddEditConditionalFieldDialog(AddEditConditionalFieldInput addEditConditionalFieldInput)
        {
            var window = new AddEditConditionalFieldWindow(addEditConditionalFieldInput);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            var vm = window.DataContext as AddEditConditionalFieldWindowViewModel;
            var result = Convert.ToBoolean(window.ShowDialog());

            return new AddEditConditionalFieldOutput
            {
                DialogResult = result,
                CurrentItem = vm.Field
            };
        }

        /// <summary>
        /// Takes no input and returns nothing; it opens the log viewer modally over the host
        /// window.
        /// </summary>
        public void ShowLogViewer()
        {
            var window = new Logging.LogViewerWindow();

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            window.ShowDialog();
        }

        /// <summary>
        /// Shows the check fields window modally; its Output comes back only on confirmation,
        /// otherwise null.
        /// </summary>
        public CheckFieldsOutput PerformCheckFields(CheckFieldsInput input)
        {
            var window = new CheckFieldsWindow(input);

            var wih = new WindowInteropHelper(window);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = window.ShowDialog();
            if (result == true)
            {
                var vm = window.DataContext as CheckFieldsWindowViewModel;
                return vm.Output;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Never returns null. A cancelled or closed dialog gives a new output whose Action is
        /// Cancel. For example, if the user closes the window without confirming, ShowDialog
        /// returns false and the caller receives Action Cancel instead of a view model output.
        /// </summary>
        public OverwriteOrDuplicateOutput ShowOverwriteOrDuplicateDialog(OverwriteOrDuplicateInput input)
        {
            OverwriteOrDuplicateWindow overwriteOrDuplicateWindow = new OverwriteOrDuplicateWindow(input);

            var wih = new WindowInteropHelper(overwriteOrDuplicateWindow);
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;

            bool? result = overwriteOrDuplicateWindow.ShowDialog();
            if (result == true)
            {
                var vm = overwriteOrDuplicateWindow.DataContext as OverwriteOrDuplicateWindowViewModel;
                return vm.Output;
            }
            else
            {
                return new OverwriteOrDuplicateOutput { Action = OverwriteOrDuplicateAction.Cancel };
            }
        }
    }
}
