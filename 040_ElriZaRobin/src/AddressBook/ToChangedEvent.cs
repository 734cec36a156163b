/*
 * Carries the whole To field text from RecipientViewModel to AddressBookWindowViewModel.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.AddressBook
{
    public class ToChangedEvent : PubSubEvent<string>
    {
    }
}
