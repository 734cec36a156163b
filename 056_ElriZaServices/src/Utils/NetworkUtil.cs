using System;
using System.Net.NetworkInformation;

namespace ElriZa.Services.Utils
{
    public static class NetworkUtil
    {
        private const int PingTimeoutMs = 3000;

        /// <summary>
        /// True when the host of the given address answers a ping. With no address, true when any
        /// network connection is up. Any failure to ping counts as offline.
        /// </summary>
        public static bool CanPingUri(Uri uri = null)
        {
            try
            {
                if (uri == null)
                {
                    return NetworkInterface.GetIsNetworkAvailable();
                }
                using (var ping = new Ping())
                {
                    return ping.Send(uri.Host, PingTimeoutMs).Status == IPStatus.Success;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
