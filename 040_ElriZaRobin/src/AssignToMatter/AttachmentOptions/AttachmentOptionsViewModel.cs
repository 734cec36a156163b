/*
 * View model for a panel that lists the attachments of the selected emails so the user can tick
 * which ones to include. On construction it reads the mode from the shared context and starts an
 * asynchronous load from the email attachment service. With more than one email it builds a
 * two-level tree of emails and their attachments; otherwise it builds a flat list of one email's
 * attachments, all checked. Through the event aggregator it announces whether any attachment
 * exists, whether the panel is expanded with attachments available, and each item whose selection
 * changed.
 */
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Services;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.DI;
using ElriZa.Services.Contracts;
using System.Windows;

namespace ElriZa.Robin.AssignToMatter.AttachmentOptions
{
    public class AttachmentOptionsViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly IEmailAttachmentService _emailAttachmentService;
        private readonly IContext _context;

        #region Fields

        private IEnumerable<EmailAttachment> emailAttachments;
        private SourceApp mode;
        private bool showAttachmentOptionsToggle;
        private bool isAttachmentsViewExpanded;

        #endregion

        #region Commands

        public DelegateCommand<EmailAttachment> AttachmentSelectionChangedCommand { get; private set; }

        #endregion

        #region Constructors

        public AttachmentOptionsViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _emailAttachmentService = ServiceLocator.Resolve<IEmailAttachmentService>();
            _context = context;
            _eventAggregator = eventAggregator;
            Mode = _context.Mode;

            AttachmentSelectionChangedCommand = new DelegateCommand<EmailAttachment>(AttachmentSelectionChanged);

            // InitData is not awaited, so the constructor returns before the list is filled.
            // EmailAttachments and ShowAttachmentOptionsToggle change later and reach the view
            // through property notifications.
            InitData();
        }

        #endregion

        #region Properties
        public IEnumerable<EmailAttachment> EmailAttachments
        {
            get { return emailAttachments; }
            set { SetProperty(ref emailAttachments, value); }
        } 
        public SourceApp Mode
        {
            get { return mode; }
            set { SetProperty(ref mode, value); }
        }       
        public bool ShowAttachmentOptionsToggle
        {
            get { return showAttachmentOptionsToggle; }
            set
            {
                SetProperty(ref showAttachmentOptionsToggle, value);
                // Publishes on every set, even when the value is unchanged, because the publish
                // does not depend on SetProperty's result.
                _eventAggregator.GetEvent<AttachmentsAvailibilityChangeEvent>().Publish(showAttachmentOptionsToggle);
            }
        }
        public bool IsAttachmentsViewExpanded
        {
            get { return isAttachmentsViewExpanded; }
            set
            {
                SetProperty(ref isAttachmentsViewExpanded, value);
                // Subscribers get one combined flag: it is true only when the panel is expanded
                // and attachments are available.
                _eventAggregator.GetEvent<AttachmentOptionsToggleChangeEvent>().Publish(IsAttachmentsViewExpanded && ShowAttachmentOptionsToggle);
            }
        }

        #endregion

        #region Methods
        /// <summary>
        /// Loads attachment info for _context.SelectedEmails and shapes it for the view. Example:
        /// two emails, one with a.pdf and b.docx and one with none, give two email nodes; only the
        /// first has non-empty Children, so attachments holds one node and the toggle becomes true.
        /// An empty result, or one email with no attachments, leaves attachments null and the
        /// toggle false.
        /// </summary>
        private async Task InitData()
        {
            List<EmailAttachmentInfo> result = await _emailAttachmentService.GetEmailAttachmentList(
                                                       new EmailAttachmentRequest
                                                       {
                                                           MailtItems = _context.SelectedEmails
                                                       });

            IEnumerable<EmailAttachment> attachments = null;
            if (result.Count > 1)
            {
                EmailAttachments = result.Select((EmailAttachmentInfo e) => new EmailAttachment()
                {
                    EmailId = e.EmailId,
                    IsChecked = true,
                    DisplayText = e.EmailSubject,
                    Type = "email",
                    FileType = "email",
                    Children = e.EmailAttachmentDetails.Select(d => new EmailAttachment()
                    {
                        EmailId = e.EmailId,
                        DisplayText = d.AttachmentName,
                        IsChecked = true,
                        Index = d.AttachmentIndex,
                        Type = "attachment",
                        FileType = GetFilType(d.AttachmentName)
                    })
                });

                // Keeps only the emails that have at least one attachment; this is used solely to
                // decide whether the toggle is shown.
                attachments = EmailAttachments.Where(a => a.Children != null && a.Children.Count() > 0);
            }
            else
            {
                // For an empty result FirstOrDefault is null, so att is null and no list is built.
                List<EmailAttachmentDetails> att = result.FirstOrDefault()?.EmailAttachmentDetails;

                if (att != null)
                {
                    // Flat list of attachment nodes, each tagged with the single email's id.
                    EmailAttachments = att.Select((EmailAttachmentDetails e) => new EmailAttachment()
                    {
                        EmailId = result.FirstOrDefault().EmailId,
                        DisplayText = e.AttachmentName,
                        IsChecked = true,
                        Index = e.AttachmentIndex,
                        Type = "attachment",
                        FileType = GetFilType(e.AttachmentName)
                    });

                    attachments = EmailAttachments;
                }
            }

            // Example: one email with three attachments gives a count of 3, so the toggle is true;
            // null attachments gives false.
            ShowAttachmentOptionsToggle = (attachments != null) ? attachments.Count() > 0 : false ;

            // Published again after loading, because the toggle may have turned true without
            // IsAttachmentsViewExpanded being set.
            _eventAggregator.GetEvent<AttachmentOptionsToggleChangeEvent>().Publish(IsAttachmentsViewExpanded && ShowAttachmentOptionsToggle);
        }
        private void AttachmentSelectionChanged(EmailAttachment bindableEmailAttachment)
        {
            // Forwards the item whose checkbox changed, unmodified, to subscribers of
            // AttachmentOptionChangedEvent.
            _eventAggregator.GetEvent<AttachmentOptionChangedEvent>().Publish(bindableEmailAttachment);
        }
        /// <summary>
        /// Returns the lowercase text after the last dot, or empty when there is no dot-separated
        /// extension. 'Report.PDF' gives 'pdf' and 'a..b' gives 'b'. 'README' gives empty because
        /// it splits into one part, and so does '.gitignore', because its empty leading entry is
        /// removed.
        /// </summary>
        private string GetFilType(string fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName))
            {
                return string.Empty;
            }
            string[] extensions = fileName.Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);

            if (extensions != null && extensions.Count() > 1)
            {
                return extensions[extensions.Length - 1].Trim().ToLower();
            }

            return string.Empty;
        }

        #endregion
    }

    /// <summary>
    /// Bindable node for either an email (Type 'email', with Children) or an attachment (Type
    /// 'attachment', with Index). InitData sets Children only on email nodes and leaves it null on
    /// attachments.
    /// </summary>
    public class EmailAttachment : BindableBase
    {
        private string emailId;
        private string type;
        private string fileType;
        private string displayText;
        private bool isChecked;
        private int index;
        private IEnumerable<EmailAttachment> children;

        public string EmailId
        {
            get { return emailId; }
            set { SetProperty(ref emailId, value); }
        }
        public string Type
        {
            get { return type; }
            set { SetProperty(ref type, value); }
        }
        public string FileType
        {
            get { return fileType; }
            set { SetProperty(ref fileType, value); }
        }
        public string DisplayText
        {
            get { return displayText; }
            set { SetProperty(ref displayText, value); }
        }
        public bool IsChecked
        {
            get { return isChecked; }
            set { SetProperty(ref isChecked, value); }
        }
        public int Index
        {
            // The attachment's index as the service reports it; it stays 0 on email nodes.
            get { return index; }
            set { SetProperty(ref index, value); }
        }
        public IEnumerable<EmailAttachment> Children
        {
            get { return children; }
            set { SetProperty(ref children, value); }
        }
    }
}
