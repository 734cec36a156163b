/*
 * Prism pub-sub event whose subscribers receive one string per publish.
 */
using ElriZa.Services.Contracts.Models;
using Prism.Events;

namespace ElriZa.Robin.AddressBook
{
    public class FilterChangedEvent : PubSubEvent<string>
    {
    }
}
