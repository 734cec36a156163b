/*
 * View model for the mapping window's OK and Cancel buttons. It wraps a MappingViewModel that
 * holds the selection and loads the localised button labels. Each command stores a MappingOutput
 * and then publishes CloseWindowEvent, with true for OK and false for Cancel. A subscriber such as
 * MappingWindow.CloseWindow uses that flag as the dialog result.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.Mapping;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.Mapping
{
    public class MappingWindowViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;

        public DelegateCommand OKCommand { get; private set; }

        public DelegateCommand CancelCommand { get; private set; }

        public MappingOutput Output { get; set; }

        private MappingViewModel _mappingUserControlDataContext;
        public MappingViewModel MappingUserControlDataContext
        {
            get => _mappingUserControlDataContext;
            set => SetProperty(ref _mappingUserControlDataContext, value);
        }

        private string _okResource;
        public string OKResource
        {
            get => _okResource;
            set => SetProperty(ref _okResource, value);
        }

        private string _cancelResource;
        public string CancelResource
        {
            get => _cancelResource;
            set => SetProperty(ref _cancelResource, value);
        }

        /// <summary>
        /// Labels are loaded before the commands exist, so the buttons have text before they can be
        /// used.
        /// </summary>
        public MappingWindowViewModel(IEventAggregator eventAggregator, MappingViewModel mappingViewModel)
        {
            _eventAggregator = eventAggregator;
            MappingUserControlDataContext = mappingViewModel;
            SetLocalisationResources();
            InitCommands();
        }

        #region Private Mehods

        private void SetLocalisationResources()
        {
            OKResource = LocalisationUtils.GetResource("mappingWindow_OKButton_Label");
            CancelResource = LocalisationUtils.GetResource("mappingWindow_CancelButton_Label");
        }

        private void InitCommands()
        {
            OKCommand = new DelegateCommand(ExecuteOKCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
        }

        #endregion

        #region Event Handlers

        private void ExecuteOKCommand()
        {
            // Output is set before publishing, so whatever closes the window on the event can
            // already read the selection.
            Output = new MappingOutput { SelectedMapping = MappingUserControlDataContext.SelectedMapping, IsCancelled = false };
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
        }

        private void ExecuteCancelCommand()
        {
            // Cancel clears the selection, so callers see a null SelectedMapping with IsCancelled
            // true rather than whatever was picked.
            Output = new MappingOutput { SelectedMapping = null, IsCancelled = true };
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        #endregion
    }
}
