namespace AutomationCore.Infrastructure.Models;

/// <summary>
/// Capture all current connections for SignalR and NordeDor Named Pipe
/// Allow us to have some control over messages between LD and Automation Core
/// </summary>
public class ConnectionInfo
{
    #region Properties
    public required string ConnectionId { set; get; }
    public required string ConnectionName { set; get; }
    #endregion
}
