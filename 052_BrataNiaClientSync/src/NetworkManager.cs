/*
 * Finds the local network interface that Windows would route through to reach a public host, and
 * reports whether any network is available.
 */
using log4net;
using System;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;

#pragma warning disable 1591

namespace BrataNia.Client.Sync
{
	internal class NetworkManager : INetworkManager
	{
		private static readonly ILog log = LogManager.GetLogger("NetworkManager");

		[DllImport("iphlpapi.dll", SetLastError = true)]
		static extern int GetBestInterface(uint destAddress, out int bestInterfaceIndex);

		public NetworkInterface GetInternetConnectedInterface()
		{
			int i;
			IPHostEntry host;
			try
			{
				// A failed DNS lookup is treated as no internet and returns null, logged only at
				// info level; a host with no IPv4 address also returns null.
				host = Dns.GetHostEntry("www.google.com");
			}
			catch (SocketException ex)
			{
				log.Info(ex);
				return null;
			}

			IPAddress v4Address = host.AddressList.FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork);
			if (v4Address == null)
				return null;
			// GetBestInterface takes the IPv4 address as a uint built from its four bytes and
			// gives back the index of the interface used for that route.
			GetBestInterface(BitConverter.ToUInt32(IPAddress.Parse(v4Address.ToString()).GetAddressBytes(), 0), out i);

			// That index is matched against the IPv4 Index of each IPv4-capable interface; the
			// result is null if none matches.
			return NetworkInterface.GetAllNetworkInterfaces()
				.Where(item => item.Supports(NetworkInterfaceComponent.IPv4))
				.Select(item => new { i = item, prop = item.GetIPProperties() })
				.Select(e => new { e.i, e.prop, v4Prop = e.prop.GetIPv4Properties() })
				.Where(e => e.v4Prop.Index == i)
				.Select(e => e.i).FirstOrDefault();
		}

		public bool IsNetworkAvailable()
		{
			return NetworkInterface.GetIsNetworkAvailable();
		}
	}
}
