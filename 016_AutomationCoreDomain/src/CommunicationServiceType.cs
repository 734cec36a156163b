/*
 * Lists two transport kinds; SignalR has value zero and Pipe one.
 */
namespace AutomationCore.Domain;

public enum CommunicationServiceType
{
    SignalR,
    Pipe
}
