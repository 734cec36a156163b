using AutomationCore.Infrastructure.Models;

namespace AutomationCore.Infrastructure.Interfaces;

/// <summary>
/// Interface to manage SignalR connections for Angular and LD
/// </summary>
public interface IConnectionManager
{
    /// <summary>
    /// Add SignalR connection
    /// </summary>
    /// <param name="connectionName">LD or test user name</param>
    /// <param name="connectionId">Hub connection Id</param>
    void AddConnection(string connectionName, string connectionId);

    /// <summary>
    /// Get SignalR connections based on supplied name
    /// </summary>
    /// <param name="connectionName">LD or test user name</param>
    /// <returns>List of Hub connectionIds</returns>
    List<string> GetConnections(string connectionName);

    /// <summary>
    /// Remove SignalR connection from management
    /// </summary>
    void RemoveConnection(string connectionId);
}
