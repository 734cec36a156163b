/*
 * Describes one Redis node by host, integer port and role string; RedisSettings lists these in
 * Nodes.
 */
namespace ElriZa.Core.Config
{
    public class RedisNode
    {
        public string Host { get; set; }
        public int Port { get; set; }
        public string Role { get; set; }
    }
}
