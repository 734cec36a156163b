/*
 * Separate from the address book's event of the same name; published true after a valid OK, false
 * on Cancel.
 */
using ElriZa.Services.Contracts;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.ApplyContainer
{
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
