/*
 * Plain data holder pairing a precedent identifier with a version identifier and type.
 */
using System;

namespace ElriZa.Services
{
    public class ContentGatewayPrecedentVersionInfo
    {
        public string PrecedentId { get; set; }
        public string Id { get; set; }
        public string Type { get; set; }
    }
}
