/*
 * View model for the dialog that asks whether an incoming group, ask or function should replace
 * the existing item with the context's Id or be added beside it as a copy. The constructor builds
 * ask, function, calculation and renaming services over the context's Word document and then sets
 * localised labels. Each command writes its change through those services and refreshes the
 * affected document fields through the custom XML service. It then stores the result in Output and
 * publishes CloseWindowEvent, with true for overwrite or duplicate and false for cancel.
 */
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Utils;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Content.Models;

namespace ElriZa.Robin.OverwriteOrDuplicate
{
    public partial class OverwriteOrDuplicateWindowViewModel : BindableBase
    {
        #region fields

        /// <summary>
        /// Filled from the dialog input; supplies the document, the existing item's Id, Name and
        /// Type, and the items to write.
        /// </summary>
        private readonly IContext _context;

        private readonly IEventAggregator _eventAggregator;

        private readonly ILeapAskService _leapAskService;

        private readonly ILeapFunctionService _leapFunctionService;

        private readonly IDocumentCalculationSessionService _documentCalculationSessionService;

        private readonly IParameterRenamingService _parameterRenamingService;

        private string _windowTitle;

        private string _textContent;

        private string _overwriteButtonLabel;

        private string _duplicateButtonLabel;

        private string _cancelButtonLabel;

        #endregion

        #region constructors
        
        public OverwriteOrDuplicateWindowViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;

            _context = context;

            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();

            // The ask and function services share this one data store, and the calculation and
            // renaming services are built on them, so all four work on the same document.
            var dataStore = new WordDocumentDataStore(context.CurrentDocument.WordDocument);
            
            _leapAskService = CustomXmlServiceFactory.CreateLeapAskService(dataStore);

            _leapFunctionService = CustomXmlServiceFactory.CreateLeapFunctionService(dataStore);
            
            _documentCalculationSessionService = new DocumentCalculationSessionService(context.CurrentDocument, _leapFunctionService);

            _parameterRenamingService = new ParameterRenamingService(_leapFunctionService, _documentCalculationSessionService, _leapAskService);

            OverwriteCommand = new DelegateCommand(ExecuteOverwrite);
            
            DuplicateCommand = new DelegateCommand(ExecuteDuplicate);
            
            CancelCommand = new DelegateCommand(ExecuteCancel);

            // Labels are formatted from _context, so it must already be populated.
            SetLocalisationResources();
        }

        #endregion

        #region properties
        
        /// <summary>
        /// Set by each command just before CloseWindowEvent is published; Id stays null after
        /// cancel.
        /// </summary>
        public OverwriteOrDuplicateOutput Output { get; set; }

        public string WindowTitle { get => _windowTitle; set => SetProperty(ref _windowTitle, value); }
        
        public string TextContent { get => _textContent; set => SetProperty(ref _textContent, value); }
        
        public string OverwriteButtonLabel { get => _overwriteButtonLabel; set => SetProperty(ref _overwriteButtonLabel, value); }
        
        public string DuplicateButtonLabel { get => _duplicateButtonLabel; set => SetProperty(ref _duplicateButtonLabel, value); }
        
        public string CancelButtonLabel { get => _cancelButtonLabel; set => SetProperty(ref _cancelButtonLabel, value); }

        public DelegateCommand OverwriteCommand { get; private set; }
        
        public DelegateCommand DuplicateCommand { get; private set; }
        
        public DelegateCommand CancelCommand { get; private set; }

        #endregion

        #region methods
        
        private void ExecuteOverwrite()
        {
            // Collects keys such as LEAPAsk/ plus an Id, naming the parameters whose document
            // fields are refreshed.
            List<string> parameterIds = new List<string>();

            if(_context.GroupToCopy != null)
            {
                var groups = _leapAskService.GetLeapAskGroups();

                // Expects a group with the context's Id. It is removed and the incoming group is
                // inserted at the same index, so the order is kept: an existing group at index 2
                // is replaced at 2.
                var existingGroup = groups.Where(a => a.Id == _context.Id).FirstOrDefault();

                var index = groups.IndexOf(existingGroup);

                groups.Remove(existingGroup);

                groups.Insert(index, _context.GroupToCopy);

                _leapAskService.SaveGroups(groups);

                parameterIds.Add($"LEAPAskGroup/{_context.GroupToCopy.Id}");
            }

            if(_context.AskToCopy != null)
            {
                var asks = _leapAskService.GetAsks();

                var existingAsk = asks.Where(a => a.Id == _context.Id).FirstOrDefault();

                // The replacement keeps the existing ask's group, whatever group the incoming ask
                // names.
                _context.AskToCopy.GroupId = existingAsk.GroupId;

                _leapAskService.AddOrUpdate(_context.AskToCopy, -1);

                parameterIds.Add($"LEAPAsk/{_context.AskToCopy.Id}");

                // References are rewritten only when the name changes, and RenameReferences
                // returns further keys whose fields also need refreshing.
                if (existingAsk.Name != _context.AskToCopy.Name)
                {
                    parameterIds.AddRange(_parameterRenamingService.RenameReferences(_context.AskToCopy));
                }

                // Refreshes the group and ask keys collected so far; the call after the function
                // branch refreshes them again along with any function keys.
                _customXmlService.UpdateFields(_context.CurrentDocument, parameterIds, false);
            }

            if (_context.FunctionToCopy != null)
            {
                var function = _leapFunctionService.getFunctions().Where(f => f.Id == _context.Id).FirstOrDefault();

                _leapFunctionService.AddOrUpdate(_context.FunctionToCopy, -1);

                // The existing function's DisplayText is passed to UpdateCalculation with the
                // incoming function. It is then compared with the new Name to decide whether
                // references are renamed.
                string currentLabel = function.DisplayText;
                _documentCalculationSessionService.UpdateCalculation(_context.FunctionToCopy, currentLabel);

                parameterIds.Add($"LEAPFunction/{_context.FunctionToCopy.Id}");

                if (currentLabel != _context.FunctionToCopy.Name)
                {
                    parameterIds.AddRange(_parameterRenamingService.RenameReferences(_context.FunctionToCopy));
                }
            }
            
            _customXmlService.UpdateFields(_context.CurrentDocument, parameterIds, false);

            Output = new OverwriteOrDuplicateOutput
            {
                Action = OverwriteOrDuplicateAction.Overwrite,
                Id = _context.Id
            };

            // True becomes the window's DialogResult through its WindowCloseEvent handler.
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        private void ExecuteDuplicate()
        {
            List<string> parameterIds = new List<string>();

            // Each branch overwrites newId, so if more than one item is set, the output reports
            // the last handled: function, then ask, then group.
            string newId = string.Empty;

            if (_context.GroupToCopy != null)
            {
                // The copy is inserted, not the incoming group. Its Name is made unique against
                // all existing group names.
                var copyGroup = _context.GroupToCopy.Copy(true);

                newId = copyGroup.Id;

                var groups = _leapAskService.GetLeapAskGroups();

                var existingNames = groups.Select(a => a.Name).ToList();

                copyGroup.Name = ParameterNaming.MakeNameUnique(copyGroup.Name, existingNames);

                var existingGroup = groups.Where(a => a.Id == _context.Id).FirstOrDefault();

                // The copy goes straight after the original, so an original at index 2 puts the
                // copy at 3. If no group has the context's Id, IndexOf gives -1 and the copy goes
                // to index 0.
                var index = groups.IndexOf(existingGroup);
                
                groups.Insert(index + 1, copyGroup);

                _leapAskService.SaveGroups(groups);

                parameterIds.Add($"LEAPAskGroup/{newId}");

                _customXmlService.UpdateFields(_context.CurrentDocument, parameterIds, false);
            }

            if (_context.AskToCopy != null)
            {
                var copyAsk = _context.AskToCopy.Copy(true);

                newId = copyAsk.Id;

                var asks = _leapAskService.GetAsks();

                var existingNames = asks.Select(a => a.Name).ToList();

                copyAsk.Name = ParameterNaming.MakeNameUnique(copyAsk.Name, existingNames);

                var existingAsk = asks.Where(a => a.Id == _context.Id).FirstOrDefault();

                // The copy joins the original ask's group and is added with the index just after
                // the original ask.
                copyAsk.GroupId = existingAsk.GroupId;

                _leapAskService.AddOrUpdate(copyAsk, asks.IndexOf(existingAsk) + 1);

                parameterIds.Add($"LEAPAsk/{newId}");

                _customXmlService.UpdateFields(_context.CurrentDocument, parameterIds, false);
            }
            
            if (_context.FunctionToCopy != null)
            {
                var copyFunction = _context.FunctionToCopy.Copy(true);

                newId = copyFunction.Id;

                var functions = _leapFunctionService.getFunctions();

                var existingNames = functions.Select(a => a.Name).ToList();

                copyFunction.Name = ParameterNaming.MakeNameUnique(copyFunction.Name, existingNames);

                var existingFunction = functions.Where(f => f.Id == _context.Id).FirstOrDefault();

                _leapFunctionService.AddOrUpdate(copyFunction, functions.IndexOf(existingFunction) + 1);

                // Unlike overwrite, the calculation gets the copy's own unique name as its label,
                // and no references are renamed.
                _documentCalculationSessionService.UpdateCalculation(copyFunction, copyFunction.Name);

                parameterIds.Add($"LEAPFunction/{newId}");
            }

            // Refreshes every collected key; the group and ask keys were already refreshed in
            // their own branches.
            _customXmlService.UpdateFields(_context.CurrentDocument, parameterIds, false);

            Output = new OverwriteOrDuplicateOutput
            {
                Action = OverwriteOrDuplicateAction.Duplicate,
                Id = newId
            };

            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        private void ExecuteCancel()
        {
            // Cancel calls no service, leaves Id null, and closes the window with DialogResult
            // false.
            Output = new OverwriteOrDuplicateOutput
            {
                Action = OverwriteOrDuplicateAction.Cancel
            };

            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        private void SetLocalisationResources()
        {
            // Type fills placeholder 0 of the title. The body template receives Type, Name, Id and
            // a newline as placeholders 0 to 3.
            WindowTitle = string.Format(LocalisationUtils.GetResource("overwriteDuplicateWindow_Title"), _context.Type);

            TextContent = string.Format(LocalisationUtils.GetResource("overwriteDuplicateWindow_TextContent_Label"), _context.Type, _context.Name, _context.Id, System.Environment.NewLine);
            
            OverwriteButtonLabel = LocalisationUtils.GetResource("overwriteDuplicateWindow_OverwriteButton_Label");

            DuplicateButtonLabel = LocalisationUtils.GetResource("overwriteDuplicateWindow_DuplicateButton_Label");

            CancelButtonLabel = LocalisationUtils.GetResource("overwriteDuplicateWindow_CancelButton_Label");
        }
        
        #endregion
    }
}
