/*
 * Configuration for an engine service. It holds region, environment and brand enums, a cache type
 * with its URL, database number and key prefix, and further URL, pipe, application version and
 * class path strings.
 */
using ValbeLio.Api.Model;


namespace ValbeLio.Api
{
    public class ServiceOptions
    {
        public Region Region { get; set; } 

        public Environment Environment { get; set;}

        public Brand Brand { get; set; }

        public CacheType CacheType { get; set; }

        public string CacheUrl { get; set; }

        public int CacheDb { get; set; }

        public string CachePrefix { get; set; }

        public string SumoUrl { get; set; }

        public string Pipe { get; set; }

        public string ApplicationVersion { get; set; }

        public string ClassPath { get; set; }

    }
}
