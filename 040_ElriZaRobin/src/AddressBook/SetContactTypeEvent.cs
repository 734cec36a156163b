/*
 * Prism pub-sub event whose subscribers receive a ContactListType value.
 */
using ElriZa.Services.Contracts.Models;
using Prism.Events;

namespace ElriZa.Robin.AddressBook
{
    public class SetContactTypeEvent : PubSubEvent<ContactListType>
    {
    }
}
