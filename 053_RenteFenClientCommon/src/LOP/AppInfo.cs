using System;
using System.Linq;
using System.Net.NetworkInformation;

namespace LOP.Core
{
    /// <summary>
    /// Facts about this machine that the client sends with its requests.
    /// </summary>
    public static class AppInfo
    {
        private static readonly Lazy<string> _deviceId = new Lazy<string>(ReadDeviceId);

        /// <summary>
        /// The physical address of the first working network adapter, or the machine name where
        /// there is none: stays the same for one machine from run to run.
        /// </summary>
        public static string DeviceId => _deviceId.Value;

        private static string ReadDeviceId()
        {
            var address = NetworkInterface.GetAllNetworkInterfaces()
                .Where(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                .Select(n => n.GetPhysicalAddress().ToString())
                .FirstOrDefault(a => !string.IsNullOrEmpty(a));
            return address ?? Environment.MachineName;
        }
    }
}
