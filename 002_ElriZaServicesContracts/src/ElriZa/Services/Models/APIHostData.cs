/*
 * Names an API host, its URL and the named targets it exposes.
 */
namespace ElriZa.Services.Models
{
    public class APIHostData
    {
        public string Host { get; set; }

        public string HostUrl { get; set; }

        public Target[] Targets { get; set; }
    }
}
