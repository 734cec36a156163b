/*
 * Holds the address book's contact type choice and search text. Each setter publishes its new
 * value on TypeChangedEvent or FilterChangedEvent, so the contact list reloads or re-filters. It
 * also listens for SetContactTypeEvent, which lets the list side switch the selected type.
 */
using ElriZa.Robin.Common.Localisation;
using Prism.Commands;
using Prism.Mvvm;
using System.Collections.Generic;
using System;
using System.Linq;
using ElriZa.Robin.Common;
using Prism.Events;

namespace ElriZa.Robin.AddressBook.FilterContacts
{
    public class FilterContactsViewModel : BindableBase
    {
        private readonly IEventAggregator _eventAggregator;
        private readonly IContext _context;
        private FilterListType selectedListType;
        private string searchTerm;

        public FilterListType SelectedListType
        {
            get { return selectedListType; }
            set
            {
                SetProperty(ref selectedListType, value);
                // This publishes even when SetProperty finds the value unchanged, so setting the
                // same type again still triggers a reload.
                _eventAggregator.GetEvent<TypeChangedEvent>().Publish(selectedListType);
            }
        }
        public string SearchTerm
        {
            get { return searchTerm; }
            set
            {
                SetProperty(ref searchTerm, value);
                _eventAggregator.GetEvent<FilterChangedEvent>().Publish(searchTerm);
            }
        }
        public List<FilterListType> ListTypes { get; set; } = new List<FilterListType>();

        public FilterContactsViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            _context = context;
            eventAggregator.GetEvent<SetContactTypeEvent>().Subscribe(SetContactType);

            foreach (ContactListType c in Enum.GetValues(typeof(ContactListType)))
            {
                ListTypes.Add(new FilterListType(c));
            }

            // ListTypes follows enum order, so the first entry is Matter. Assigning it publishes
            // TypeChangedEvent during construction.
            SelectedListType = ListTypes[0];
        }

        private void SetContactType(ContactListType type)
        {
            SelectedListType = ListTypes.Where(c => c.ContactListType == type).FirstOrDefault();
        }
    }
}
