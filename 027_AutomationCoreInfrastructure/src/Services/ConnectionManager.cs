/*
 * Keeps a thread-safe, in-memory map from SignalR connection ids to the session id each one joined
 * with. One session may own several connections. All access goes through a lock on the list
 * itself.
 */
using AutomationCore.Infrastructure.Interfaces;
using AutomationCore.Infrastructure.Models;

namespace AutomationCore.Infrastructure.Services;
public class ConnectionManager : IConnectionManager
{
    private List<ConnectionInfo> _connections = new List<ConnectionInfo>();

    public ConnectionManager()
    {
    }

    /// <summary>
    /// The session id is stored as ConnectionName. A connection id that is already present is
    /// ignored, so reconnect events never create duplicates.
    /// </summary>
    public void AddConnection(string sessionId, string connectionId)
    {
        lock (_connections)
        if (_connections.Where(c => c.ConnectionId == connectionId).Select(c => c.ConnectionId).Count() <= 0)
        {
            _connections.Add(new ConnectionInfo()
            {
                ConnectionId = connectionId,
                ConnectionName = sessionId,
            });
        }
    }

    /// <summary>
    /// Unknown connection ids are ignored.
    /// </summary>
    public void RemoveConnection(string connectionId)
    {
        lock (_connections)
        {
            var item = _connections.Where(c => c.ConnectionId == connectionId).FirstOrDefault();
            if (item != null)
            {
                _connections.Remove(item);
            }
        }
    }

    /// <summary>
    /// Returns a new list built under the lock, so callers can iterate it without holding the lock.
    /// It is empty when the session has no connections.
    /// </summary>
    public List<string> GetConnections(string connectionName)
    {
        lock (_connections)
        {
            return _connections.Where(c => c.ConnectionName == connectionName).Select(c => c.ConnectionId).ToList();
        }
    }
}
