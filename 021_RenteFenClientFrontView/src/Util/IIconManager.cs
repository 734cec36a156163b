/*
 * Read-only provider of one icon per status state, an array of sync icons, and the application
 * name.
 */
using System.Drawing;


namespace RenteFen.Client.FrontView.Util
{
    interface IIconManager
    {
        Icon OfflineIcon { get; }
        Icon WarningIcon { get; }
        Icon IdleIcon { get; }
        Icon ErrorIcon { get; }
        Icon[] SyncIcons { get; }
        string ApplicationName { get; }
    }
}
