/*
 * Holds the To, Cc and Bcc text and fills it from contacts chosen in the contact list. It keeps
 * the latest selection for the To, Cc and Bcc commands. A double-click adds contacts to the field
 * whose box last had focus. Every assignment to a recipient property publishes the whole new text,
 * which the window view model copies into its output.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Robin.AddressBook.Recipients
{
    public class RecipientViewModel : BindableBase
    {
        private readonly IContext _context;
        #region Fields

        private IEventAggregator _eventAggregator;

        #endregion Fields

        #region Properties
        string to;
        public string To
        {
            get { return to; }
            // Publishes after each set, whatever SetProperty returns, so subscribers receive the
            // current text even when it did not change.
            set { SetProperty(ref to, value); _eventAggregator.GetEvent<ToChangedEvent>().Publish(value); }
        }
        string cc;
        public string Cc
        {
            get { return cc; }
            set { SetProperty(ref cc, value); _eventAggregator.GetEvent<CcChangedEvent>().Publish(value); }
        }
        string bcc;
        public string Bcc
        {
            get { return bcc; }
            set { SetProperty(ref bcc, value); _eventAggregator.GetEvent<BccChangedEvent>().Publish(value); }
        }

        ContactType currentFocus;
        public ContactType CurrentFocus
        {
            get { return currentFocus; }
            set { SetProperty(ref currentFocus, value); }
        }


        /// <summary>
        /// Replaced whole by each selection event, written to the field directly, so no change
        /// notification is raised.
        /// </summary>
        List<PelvaVikContact> currentlySelected;
        public List<PelvaVikContact> CurrentlySelected
        {
            get { return currentlySelected; }
            set { SetProperty(ref currentlySelected, value); }
        }

        #endregion Properties

        #region Commands
        public DelegateCommand ClickToCommand { get; private set; }
        public DelegateCommand ClickCCCommand { get; private set; }
        public DelegateCommand ClickBCCCommand { get; private set; }
        #endregion Commands
        #region Constructors

        public RecipientViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            _context = context;

            // These setters publish events, so _eventAggregator must be assigned first or the
            // publish throws; this is also how the context's initial values reach the window
            // output.
            To = _context.To;
            Bcc = _context.BCC;
            Cc = _context.CC;

            ClickToCommand = new DelegateCommand(ClickTo);
            ClickCCCommand = new DelegateCommand(ClickCC);
            ClickBCCCommand = new DelegateCommand(ClickBCC);

            eventAggregator.GetEvent<SelectedContactChangedEvent>().Subscribe(SelectedContactChanged);
            eventAggregator.GetEvent<SelectedContactDoubleClickEvent>().Subscribe(SelectedContactDoubleClick);

        }
        private void ClickTo()
        {
            SetRecipients(currentlySelected, ContactType.To);
        }
        private void ClickCC()
        {
            SetRecipients(currentlySelected, ContactType.Cc);
        }
        private void ClickBCC()
        {
            SetRecipients(currentlySelected, ContactType.Bcc);
            // Publishes the Bcc text even when nothing was selected, so the output still receives
            // the current value.
            _eventAggregator.GetEvent<BccChangedEvent>().Publish(Bcc);
        }

        private void SelectedContactChanged(List<PelvaVikContact> selectedEmailContacts)
        {
            currentlySelected = selectedEmailContacts;
        }
        private void SelectedContactDoubleClick(List<PelvaVikContact> selectedEmailContacts)
        {
            SetRecipients(selectedEmailContacts, currentFocus);
        }

        /// <summary>
        /// Does nothing for a null or empty selection; Cc and Bcc go to their own fields, and any
        /// other type, To included, goes to To.
        /// </summary>
        private void SetRecipients(List<PelvaVikContact> selectedEmailContacts, ContactType recipientType)
        {
            if (selectedEmailContacts != null && selectedEmailContacts.Count > 0)
            {
                List<string> addedEmails = selectedEmailContacts.Select(e => e.Email).ToList();
                switch (recipientType)
                {
                    case ContactType.Cc:
                        Cc = GetEmailList(addedEmails, Cc);
                        break;
                    case ContactType.Bcc:
                        Bcc = GetEmailList(addedEmails, Bcc);
                        break;
                    default:
                        To = GetEmailList(addedEmails, To);
                        break;
                }
            }
        }

        private string GetEmailList(List<string> addedEmails, string currentEmails)
        {
            var emailsList = new List<string>();
            if (!string.IsNullOrEmpty(currentEmails))
            {
                // Blank pieces are dropped, so trailing or doubled separators disappear.
                emailsList = currentEmails.Split(';').Where(e => !string.IsNullOrWhiteSpace(e))
                    .Select(e => e.Trim().ToLower()).ToList();
            }

            foreach (var i in addedEmails)
            {
                // The check runs against the growing list, so a repeat within addedEmails is
                // skipped only if its first copy was already trimmed and lower-case.
                if (!emailsList.Contains(i?.Trim().ToLower()))
                {
                    emailsList.Add(i);
                }
            }

            return string.Join("; ", emailsList);
        }

        #endregion Constructors
    }
}
