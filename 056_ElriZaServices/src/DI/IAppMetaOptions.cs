/*
 * Settable options holding the application's icon, display name and version string.
 */
using System.Drawing;

namespace ElriZa.Services.DI
{
    public interface IAppMetaOptions
    {
        Icon ApplicationIcon { get; set; }
        string ApplicationName { get; set; }
        string ApplicationVersion { get; set; }
    }
}
