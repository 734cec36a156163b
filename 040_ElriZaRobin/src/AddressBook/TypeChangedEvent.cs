/*
 * Prism pub-sub event passing a FilterListType, a contact list type with its display name.
 */
using ElriZa.Robin.AddressBook.FilterContacts;
using ElriZa.Services.Contracts.Models;
using Prism.Events;

namespace ElriZa.Robin.AddressBook
{
    public class TypeChangedEvent : PubSubEvent<FilterListType>
    {
    }
}
