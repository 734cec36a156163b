/*
 * Carries the current contact selection; RecipientViewModel stores it for the To, Cc and Bcc
 * buttons.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System.Collections.Generic;

namespace ElriZa.Robin.AddressBook
{
    public class SelectedContactChangedEvent : PubSubEvent<List<PelvaVikContact>>
    {
    }
}
