/*
 * Wraps a ContactListType so a list can show it, with Name computed from the value's description.
 */
using ElriZa.Content.Models;
using ElriZa.Robin.AddressBook.ContactList;
using Microsoft.Office.Interop.Word;
using Prism.Commands;
using Prism.Mvvm;

namespace ElriZa.Robin.AddressBook.FilterContacts
{
    public class FilterListType
    {
        #region Fields

        private ContactListType _contactListType;

        #endregion Fields

        #region Constructors

        public FilterListType(ContactListType contactListType)
        {
            _contactListType = contactListType;
        }

        #endregion Constructors

        #region Properties

        public ContactListType ContactListType => _contactListType;
        /// <summary>
        /// GetDescription runs every time Name is read; nothing is cached.
        /// </summary>
        public string Name => _contactListType.GetDescription();

        #endregion Properties
    }
}
