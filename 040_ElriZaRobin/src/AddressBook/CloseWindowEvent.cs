/*
 * Footer publishes true for OK, false for Cancel; the window closes accordingly.
 */
using ElriZa.Services.Contracts;
using Prism.Events;

namespace ElriZa.Robin.AddressBook
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
