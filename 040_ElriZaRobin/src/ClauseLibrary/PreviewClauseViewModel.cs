/*
 * Drives the clause preview pane entirely through events. A RequestClausePreviewEvent stores the
 * PDF path for binding and publishes ShowClausePreviewEvent. The insert and close commands both
 * end by publishing HideClausePreviewEvent. Besides the path, its only state is the localised
 * button labels.
 */
using System;
using ElriZa.Robin.Common.Localisation;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.ClauseLibrary
{
    class PreviewClauseViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;

        #region Commands
        public DelegateCommand InsertClosePreviewCommand { get; private set; }
        public DelegateCommand ClosePreviewCommand { get; private set; }

        #endregion

        #region Resource keys
        private string _PdfFilePath;
        public string PdfFilePath
        {
            get { return _PdfFilePath; }
            set { SetProperty(ref _PdfFilePath, value); }
        }

        private string _insertResource;
        public string InsertResource
        {
            get { return _insertResource; }
            set { SetProperty(ref _insertResource, value); }
        }
        private string _closeResource;
        public string CloseResource
        {
            get { return _closeResource; }
            set { SetProperty(ref _closeResource, value); }
        }
        #endregion

        public PreviewClauseViewModel(IEventAggregator eventAggregator)
        {
            _eventAggregator = eventAggregator;

            _eventAggregator.GetEvent<RequestClausePreviewEvent>().Subscribe(PreviewRequested);

            SetLocalisationResources();
            InitCommands();
        }

        private void SetLocalisationResources()
        {
            this.InsertResource = LocalisationUtils.GetResource("previewClauseView_InsertButton_Label");
            this.CloseResource = LocalisationUtils.GetResource("previewClauseView_CloseButton_Label");
        }

        private void InitCommands()
        {
            // Both commands share ClosePreview. Insert passes true, so InsertClausePreviewEvent is
            // published before the hide event.
            this.InsertClosePreviewCommand = new DelegateCommand(() => { ClosePreview(true); });
            this.ClosePreviewCommand = new DelegateCommand(() => { ClosePreview(false); });
        }

        protected virtual void ClosePreview(bool insertClause = false)
        {
            if (insertClause)
            {
                _eventAggregator.GetEvent<InsertClausePreviewEvent>().Publish();
            }

            _eventAggregator.GetEvent<HideClausePreviewEvent>().Publish();
        }

        private void PreviewRequested(string pdfFilePath)
        {
            // The path is set before Show is published, so the view already has the new PDF when
            // it is shown.
            this.PdfFilePath = pdfFilePath;
            _eventAggregator.GetEvent<ShowClausePreviewEvent>().Publish();
        }
    }
}
