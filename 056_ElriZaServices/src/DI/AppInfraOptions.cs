/*
 * Holds host and application settings behind two contracts; PipeNameAffix upper-cases the
 * description of Type each time it is read.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Content.Models;
using System.Drawing;

namespace ElriZa.Services.DI
{
    public class HostApplicationOptions : IHostApplicationOptions
    {
        public HostApplicationTypes Type { get; set; }
        public string PipeNameAffix => Type.GetDescription().ToUpper();
    }

    public class AppMetaOptions : IAppMetaOptions
    {
        public Icon ApplicationIcon { get; set; }
        public string ApplicationName { get; set; }
        public string ApplicationVersion { get; set; }
    }
}
