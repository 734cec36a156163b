/*
 * Carries double-clicked contacts; RecipientViewModel adds them to whichever field last had focus.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;

namespace ElriZa.Robin.AddressBook
{
    public class SelectedContactDoubleClickEvent : Prism.Events.PubSubEvent<List<PelvaVikContact>>
    {
    }
}
