/*
 * Loads matter or firm email contacts from the contacts service and exposes the subset that
 * matches the current search text. FilterContactsViewModel drives it through TypeChangedEvent and
 * FilterChangedEvent. When the first matter load is empty, it publishes SetContactTypeEvent to
 * switch to firm contacts. It republishes the grid selection on its selection-change and
 * double-click commands. _emailContacts keeps the last full load and _filter the last search, so a
 * change to either re-filters from both.
 */
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.AddressBook.FilterContacts;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using ElriZa.Robin.Common;

namespace ElriZa.Robin.AddressBook.ContactList
{
    public class ContactListViewModel : BindableBase
    {
        private readonly ILeapContactsService _contactsService;
        private readonly IContext _context;

        private Visibility _loadingDataVisibility = Visibility.Hidden;
        public Visibility LoadingDataVisibility
        {
            get { return _loadingDataVisibility; }
            set { SetProperty(ref _loadingDataVisibility, value); }
        }

        public DelegateCommand ContactSelectionChangedCommand { get; private set; }

        public DelegateCommand ContactDoubleClickCommand { get; private set; }

        /// <summary>
        /// Null until a load completes; filtering a null list leaves FilteredContacts null.
        /// </summary>
        private List<PelvaVikContact> _emailContacts;
        /// <summary>
        /// Kept so that a reload applies the current search again.
        /// </summary>
        private string _filter;

        private IEventAggregator _eventAggregator;

        public ContactListViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            _contactsService = Services.DI.ServiceLocator.Resolve<ILeapContactsService>(); ;
            this._context = context;
            eventAggregator.GetEvent<TypeChangedEvent>().Subscribe(TypeChanged);
            eventAggregator.GetEvent<FilterChangedEvent>().Subscribe(FilterChanged);
            ContactSelectionChangedCommand = new DelegateCommand(ContactSelectionChanged);
            ContactDoubleClickCommand = new DelegateCommand(ContactDoubleClick);
            InitData();
        }
        private List<PelvaVikContact> selectedContacts;
        public List<PelvaVikContact> SelectedContacts
        {
            get { return selectedContacts; }
            set { SetProperty(ref selectedContacts, value); }
        }

        private List<PelvaVikContact> filteredContacts;
        public List<PelvaVikContact> FilteredContacts
        {
            get { return filteredContacts; }
            set { SetProperty(ref filteredContacts, value); }
        }

        internal void InitData()
        {
            // With no context or no matter id, no load starts and FilteredContacts stays null
            // until the type changes.
            if (_context != null && _context.MatterId != null)
            {
                LoadingDataVisibility = Visibility.Visible;
                // RunSynchronously on an async lambda only runs it up to the first await, so the
                // loading flag is hidden inside the lambda once the data arrives or the load fails.
                Task task = new Task(async () =>
                {
                    try
                    {
                        await SetData(_context.ListType, true);
                    }
                    catch (Exception ex)
                    {
                        // Load failures only reach debug output; the previously loaded list and
                        // filter result stay as they were.
                        System.Diagnostics.Debug.WriteLine(ex);
                    }
                    finally
                    {
                        LoadingDataVisibility = Visibility.Hidden;
                    }
                });

                task.RunSynchronously();
            }
        }

        /// <summary>
        /// Reloads for the newly chosen type without the empty-matter fallback, so an empty matter
        /// list stays shown. Unlike InitData, it does not show the loading indicator.
        /// </summary>
        private void TypeChanged(FilterListType filterListType)
        {
            Task task = new Task(async () =>
            {
                try
                {
                    await SetData(filterListType.ContactListType);
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Debug.WriteLine(ex);
                }
            });

            task.RunSynchronously();
        }

        /// <summary>
        /// Re-filters the list already in memory; no service call is made.
        /// </summary>
        private void FilterChanged(string filter)
        {
            _filter = filter;
            CheckFilter(_filter);
        }

        /// <summary>
        /// Picks the service call by type, then applies the stored filter. Only InitData sets the
        /// fallback flag, so only the first load can switch to firm contacts. An empty matter list
        /// publishes SetContactTypeEvent. FilterContactsViewModel then sets its selected type,
        /// which publishes TypeChangedEvent, and TypeChanged loads the firm list.
        /// </summary>
        private async Task SetData(ContactListType contactListType, bool setTypeToFirmWhenMatterContactIsEmpty = false)
        {
            if (contactListType == ContactListType.Matter)
            {
                _emailContacts = await _contactsService.GetMatterEmailContacts(_context.MatterId);
            }
            else
            {
                _emailContacts = await _contactsService.GetFirmEmailContacts();
            }

            if (_emailContacts.Count == 0 && contactListType == ContactListType.Matter && setTypeToFirmWhenMatterContactIsEmpty)
            {
                _eventAggregator.GetEvent<SetContactTypeEvent>().Publish(ContactListType.Firm);
            }
            CheckFilter(_filter);
        }

        private void CheckFilter(string filter)
        {
            if (string.IsNullOrEmpty(filter))
            {
                // With no search text, the full loaded list itself is shown.
                FilteredContacts = _emailContacts;
            }
            else
            {
                // Case-insensitive substring match on email or name, e.g. "smi" matches "J.Smith".
                // A null Email or Name does not match.
                FilteredContacts = _emailContacts?.Where(f => f.Email?.ToLower().Contains(filter.ToLower()) == true || f.Name?.ToLower().Contains(filter.ToLower()) == true).ToList();
            }
        }

        /// <summary>
        /// Publishes the list last set by the view's selection handler; it is null before any
        /// selection.
        /// </summary>
        private void ContactSelectionChanged()
        {
            _eventAggregator.GetEvent<SelectedContactChangedEvent>().Publish(SelectedContacts);
        }
        private void ContactDoubleClick()
        {
            _eventAggregator.GetEvent<SelectedContactDoubleClickEvent>().Publish(SelectedContacts);
        }
    }
}
