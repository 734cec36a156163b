/*
 * Groups Redis connection details: client name, region, database, key prefixes, password and a
 * list of RedisNode entries. None has a default, so Nodes is null unless filled. Several names
 * repeat ones on ApiSettings, but the two types share no code.
 */
using System.Collections.Generic;

namespace ElriZa.Core.Config
{
    public class RedisSettings
    {
        public string RedisSettingsParameterName { get; set; }
        public string SharedParamStoreIAMRole { get; set; }
        public string RedisClientName { get; set; }
        public string RedisRegion { get; set; }
        public string RedisDb { get; set; }
        public string RedisPrefix { get; set; }
        public string RedisAutomationPrefix { get; set; }
        public List<RedisNode> Nodes { get; set; }
        public string Password { get; set; }
    }
}
