/*
 * Holds only a session identifier, the field other requests also carry.
 */
namespace ElriZa.JS.Contracts.Models
{
    public class Session
    {
        public string sessionId { get; set; }
    }
}
