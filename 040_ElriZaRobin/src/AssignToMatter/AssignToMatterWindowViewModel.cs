/*
 * Collects the user's choices in the assign-to-matter window into an AssignToMatterOutput object.
 * The constructor takes title, icon, sort, filter and short-name settings from the shared
 * IContext, then subscribes to the window's aggregator events. Each handler writes its payload
 * into Output, creating Output first if it is null. Selecting a matter also applies that matter's
 * default folder from the context, and attachment checkbox changes are kept as a per-email list of
 * excluded attachment indexes. Two events drive only view state: whether the attachment options
 * panel is expanded, and whether its toggle is shown.
 */
namespace ElriZa.Robin.AssignToMatter
{
    using ElriZa.Services.Contracts.Model;
    using ElriZa.Services.Logging;
    using Prism.Events;
    using Prism.Mvvm;
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.IO;
    using System.Windows.Media.Imaging;

    public class AssignToMatterWindowViewModel : BindableBase
    {
        private readonly ILogger _logger;
        private readonly IContext _context;
        private readonly IEventAggregator _eventAggregator;
        private bool attachmentsViewExpanded = false;
        private bool showAttachmentOptionsToggle = false;
        private string _windowTitle;


        public AssignToMatterWindowViewModel(IContext context, IEventAggregator eventAggregator)
        {
            _logger = LoggerFactory.Create<AssignToMatterWindowViewModel>();
            _context = context;
            _eventAggregator = eventAggregator;
            Title = context.WindowTitle;
            WindowIcon = ConvertToBitmapImage(context.WindowIcon);
            eventAggregator.GetEvent<MatterSelectionChangedEvent>().Subscribe(MatterSelectionChanged);
            eventAggregator.GetEvent<FolderSelectionChangedEvent>().Subscribe(FolderSelectionChanged);
            eventAggregator.GetEvent<DocumentNameChangedEvent>().Subscribe(DocumentNameChanged);
            eventAggregator.GetEvent<AttachmentOptionChangedEvent>().Subscribe(AttachmentOptionChanged);
            eventAggregator.GetEvent<MatterListSortChangedEvent>().Subscribe(MatterListSortChanged);
            eventAggregator.GetEvent<MatterFilterChangedEvent>().Subscribe(MatterFilterChanged);
            eventAggregator.GetEvent<AttachmentOptionsToggleChangeEvent>().Subscribe(AttachmentOptionsViewToggleChanged);
            // The payload directly decides whether the attachment options toggle is shown.
            eventAggregator.GetEvent<AttachmentsAvailibilityChangeEvent>().Subscribe((bool result) => { ShowAttachmentOptionsToggle = result; });
            eventAggregator.GetEvent<BillableChangedEvent>().Subscribe(BillableChanged);
            eventAggregator.GetEvent<IsShortNameChangedEvent>().Subscribe(IsShortNameChanged);
            if (Output == null)
            {
                Output = new AssignToMatterOutput();
            }
            // A blank saved sort column falls back to FirstDescription, and a null saved direction
            // falls back to Ascending. For example, a context with SortMemberPath "" and
            // SortDirection null gives FirstDescription, Ascending.
            Output.SortMemberPath = string.IsNullOrWhiteSpace(_context.SortMemberPath) ? "FirstDescription" : _context.SortMemberPath;
            Output.SortDirection = _context.SortDirection == null ? ListSortDirection.Ascending : _context.SortDirection;
            Output.SelectedFilter = _context.SelectedMatterFilter;
            Output.IsShortName = _context.IsShortName;
            // WindowTitle is a localised header text with change notification, separate from
            // Title, which holds the context's window title and is set only here.
            WindowTitle = Common.Localisation.LocalisationUtils.GetResource("assignToMatterWindow_HeaderText_Label");
        }
        public string Title { get; set; }
        public BitmapImage WindowIcon { get; set; }

        public AssignToMatterOutput Output { get; set; }
        public bool AttachmentsViewExpanded
        {
            get { return attachmentsViewExpanded; }
            set
            {
                SetProperty(ref attachmentsViewExpanded, value);
            }
        }
        public bool ShowAttachmentOptionsToggle
        {
            get { return showAttachmentOptionsToggle; }
            set
            {
                SetProperty(ref showAttachmentOptionsToggle, value);
            }
        }
        public string WindowTitle
        {
            get { return _windowTitle; }
            set { SetProperty(ref _windowTitle, value); }
        }

        /// <summary>
        /// Looks up the selected matter's id in the context's DefaultFolders; when there is no
        /// entry, FolderId keeps whatever value it had before.
        /// </summary>
        private void SetToDefaultFolder()
        {
            if (_context.DefaultFolders.ContainsKey(Output.MatterId))
            {
                Output.FolderId = _context.DefaultFolders[Output.MatterId];
            }
        }

        /// <summary>
        /// A null selection is ignored, so the previous matter and folder stay in Output. The
        /// matter id is stored before the default folder is applied, because the folder lookup
        /// reads Output.MatterId.
        /// </summary>
        private void MatterSelectionChanged(MatterInfo matterInfo)
        {
            if (matterInfo != null)
            {
                if (Output == null)
                {
                    Output = new AssignToMatterOutput();
                }
                Output.MatterId = matterInfo.MatterId;
                Output.MatterFileNumber = matterInfo.FileNumber;
                SetToDefaultFolder();
            }
        }

        private void MatterListSortChanged(MatterSortInfo sortInfo)
        {
            if (Output == null)
            {
                Output = new AssignToMatterOutput();
            }
            Output.SortDirection = sortInfo.SortDirection;
            Output.SortMemberPath = sortInfo.SortMemberPath;
        }

        private void MatterFilterChanged(string selectedFilter)
        {
            if (Output == null)
            {
                Output = new AssignToMatterOutput();
            }
            Output.SelectedFilter = selectedFilter;
        }

        /// <summary>
        /// A null folder is ignored and the current FolderId stays.
        /// </summary>
        private void FolderSelectionChanged(MatterFolderInfo matterFolderInfo)
        {
            if (matterFolderInfo != null)
            {
                if (Output == null)
                {
                    Output = new AssignToMatterOutput();
                }
                Output.FolderId = matterFolderInfo.FolderId;
            }
        }

        private void DocumentNameChanged(string documentName)
        {
            if (Output == null)
            {
                Output = new AssignToMatterOutput();
            }
            Output.DocumentName = documentName;
            // Published only after the name is stored, so when the completion event fires Output
            // already holds the new name.
            _eventAggregator.GetEvent<DocumentNameChangeCompletedEvent>().Publish();
        }

        private void BillableChanged(bool isBillable)
        {
            if (Output == null)
            {
                Output = new AssignToMatterOutput();
            }
            Output.IsBillable = isBillable;
        }

        private void IsShortNameChanged(bool isShortName)
        {
            if (Output == null)
            {
                Output = new AssignToMatterOutput();
            }
            Output.IsShortName = isShortName;
        }

        /// <summary>
        /// Keeps, for each email id, the indexes of attachments the user has unchecked. A checked
        /// attachment is removed from its email's list, and an unchecked one is added only if
        /// absent, so an index is never stored twice. For example, unchecking index 2 of email A
        /// gives {A: [2]}; checking it again gives {A: []}, and the empty list stays in the
        /// dictionary.
        /// </summary>
        private void AttachmentOptionChanged(AttachmentOptions.EmailAttachment emailAttachment)
        {
            if (Output == null)
            {
                Output = new AssignToMatterOutput();
            }

            if (Output.ExcludedEmailAttachments == null)
            {
                Output.ExcludedEmailAttachments = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<int>>();
            }

            if (!Output.ExcludedEmailAttachments.ContainsKey(emailAttachment.EmailId))
            {
                Output.ExcludedEmailAttachments.Add(emailAttachment.EmailId, new System.Collections.Generic.List<int>());
            }

            // Covers an entry stored with a null list, since the dictionary is reachable through
            // the public Output property.
            if (Output.ExcludedEmailAttachments[emailAttachment.EmailId] == null)
            {
                Output.ExcludedEmailAttachments[emailAttachment.EmailId] = new System.Collections.Generic.List<int>();
            }

            // Checking an index that is not listed, or unchecking one that is already listed,
            // leaves the list unchanged.
            if (Output.ExcludedEmailAttachments[emailAttachment.EmailId].Contains(emailAttachment.Index))
            {
                if (emailAttachment.IsChecked)
                {
                    Output.ExcludedEmailAttachments[emailAttachment.EmailId].Remove(emailAttachment.Index);
                }
            }
            else
            {
                if (!emailAttachment.IsChecked)
                {
                    Output.ExcludedEmailAttachments[emailAttachment.EmailId].Add(emailAttachment.Index);
                }
            }
        }

        private void AttachmentOptionsViewToggleChanged(bool showAttachmentsViewSplitter)
        {
            AttachmentsViewExpanded = showAttachmentsViewSplitter;
        }

        /// <summary>
        /// Encodes the bitmap as PNG into a memory stream and loads a BitmapImage from that stream;
        /// a null bitmap returns null. Freeze makes the image read-only so it can be used from
        /// threads other than the one that created it. If encoding or loading throws, the error is
        /// logged and the BitmapImage created at the start is returned instead of null.
        /// </summary>
        private BitmapImage ConvertToBitmapImage(Bitmap value)
        {
            var image = new BitmapImage();
            try
            {
                Bitmap bitmap = value;
                if (bitmap == null)
                {
                    return null;
                }
                MemoryStream ms = new MemoryStream();
                bitmap.Save(ms, ImageFormat.Png);
                image.BeginInit();
                // Save leaves the stream positioned at its end, so it is rewound before the image
                // reads from it.
                ms.Seek(0, SeekOrigin.Begin);
                image.StreamSource = ms;
                image.EndInit();
                image.Freeze();

            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return image;


        }

    }
}
