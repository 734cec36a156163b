/*
 * Backs a dialog for choosing a container. It loads the container list from the container service
 * and lets the user widen it to all document types. On OK it builds an ApplyContainerOutput with
 * the chosen container's id, then publishes CloseWindowEvent true; Cancel publishes false without
 * setting Output. The logger and container service come from static factories, while the event
 * aggregator and context are injected.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;

namespace ElriZa.Robin.ApplyContainer
{
    public class ApplyContainerWindowViewModel : BindableBase
    {
        #region Fields

        private readonly ILogger _logger;
        private readonly IContainerService _containerService;
        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;
        private string _titleResource;
        private string _viewAllDocumentTypesResource;
        private string _documentTypeResource;
        private string _okResource;
        private string _cancelResource;
        private List<ContainerInfo> _containerInfoList;
        private ContainerInfo _selectedContainerInfo;
        private bool _viewAllDocumentTypes;

        #endregion Fields

        #region Commands

        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }

        #endregion Commands

        #region Constructors
        /// <summary>
        /// Order matters: InitCommands runs before Init and before any selection, because the
        /// SelectedContainerInfo setter dereferences OkCommand.
        /// </summary>
        public ApplyContainerWindowViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _logger = LoggerFactory.Create<ApplyContainerWindowViewModel>();
            _containerService = ServiceLocator.Resolve<IContainerService>();
            _eventAggregator = eventAggregator;
            _context = context;
            SetLocalisationResources();
            InitCommands();
            Init();
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Labels are looked up by key once, at construction, and are not refreshed afterwards.
        /// </summary>
        private void SetLocalisationResources()
        {
            TitleResource = LocalisationUtils.GetResource("applyContainerWindow_Title");
            ViewAllDocumentTypesResource = LocalisationUtils.GetResource("applyContainerWindow_ViewAllDocumentTypes_Label");
            DocumentTypeResource = LocalisationUtils.GetResource("applyContainerWindow_DocumentType_Label");
            OkResource = LocalisationUtils.GetResource("applyContainerWindow_OKButton_Label");
            CancelResource = LocalisationUtils.GetResource("applyContainerWindow_CancelButton_Label");
        }

        private void InitCommands()
        {
            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
        }

        /// <summary>
        /// Deleted items are always excluded; only the range of document types varies, and the
        /// default false gives the first, narrower list.
        /// </summary>
        private void Init(bool viewAllDocumentTypes = false)
        {
            ContainerInfoList = _containerService
                .GetContainerList(viewAllDocumentTypes: viewAllDocumentTypes, viewDeletedDocuments: false);
        }

        /// <summary>
        /// With no selection, Validate throws and the catch logs and shows the error; no close
        /// event is published, so the dialog stays open and Output is unchanged.
        /// </summary>
        private void ExecuteOkCommand()
        {
            try
            {
                Validate();
                // Output is set only after validation passes, so any close with true follows an
                // assignment carrying a container id.
                Output = new ApplyContainerOutput
                {
                    NewSelectedContainerId = SelectedContainerInfo.ContainerId
                };
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        /// <summary>
        /// The only rule checked is that a container is selected; the localized text becomes the
        /// message of the exception passed to the error display.
        /// </summary>
        private void Validate()
        {
            if (SelectedContainerInfo is null)
            {
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_SelectDocumentType_Error"));
            }
        }

        private void ExecuteCancelCommand()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        #endregion Methods

        #region Properties

        /// <summary>
        /// Stays null until an OK passes validation.
        /// </summary>
        public ApplyContainerOutput Output { get; set; }

        public string TitleResource
        {
            get => _titleResource;
            set => SetProperty(ref _titleResource, value);
        }

        public string ViewAllDocumentTypesResource
        {
            get => _viewAllDocumentTypesResource;
            set => SetProperty(ref _viewAllDocumentTypesResource, value);
        }

        public string DocumentTypeResource
        {
            get => _documentTypeResource;
            set => SetProperty(ref _documentTypeResource, value);
        }

        public string OkResource
        {
            get => _okResource;
            set => SetProperty(ref _okResource, value);
        }

        public string CancelResource
        {
            get => _cancelResource;
            set => SetProperty(ref _cancelResource, value);
        }

        /// <summary>
        /// Replaced whole on each reload; SetProperty notifies only when the new list reference
        /// differs.
        /// </summary>
        public List<ContainerInfo> ContainerInfoList
        {
            get => _containerInfoList;
            set => SetProperty(ref _containerInfoList, value);
        }

        /// <summary>
        /// Raises OkCommand's can-execute notification on each set, so OkCommand must already
        /// exist.
        /// </summary>
        public ContainerInfo SelectedContainerInfo
        {
            get => _selectedContainerInfo;
            set
            {
                SetProperty(ref _selectedContainerInfo, value);
                OkCommand.RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Every assignment reloads the list from the service, even one that repeats the current
        /// value; the reload replaces ContainerInfoList but leaves the selection as it was.
        /// </summary>
        public bool ViewAllDocumentTypes
        {
            get => _viewAllDocumentTypes;
            set
            {
                SetProperty(ref _viewAllDocumentTypes, value);
                Init(_viewAllDocumentTypes);
            }
        }

        #endregion Properties
    }
}
