/*
 * Abstraction the send handler calls, taking the mapped payload and the SendToLD flag.
 */
using AutomationCore.Domain;
using AutomationCore.Application.Commands;

namespace AutomationCore.Application
{
    public interface IAPIMessageService
    {
        Task SendMessage(AutomationCorePayload payload, bool sendToLD);
    }
}
