/*
 * Reads and writes values under HKEY_LOCAL_MACHINE. ReadLocalMachineRegistry checks both
 * arguments, then returns a named value cast to string, logging and returning null when the key is
 * missing or the read fails. ConfigureOnFailureResume writes a fixed binary FailureActions value
 * into a named service's key and lets failures reach the caller.
 */
using System;
using log4net;
using Microsoft.Win32;

namespace BrataNia.Client.Sync.Helper
{
	public class WindowsRegistryFile : IRegistryFile
	{
		public string ReadLocalMachineRegistry(string subKey, string name)
		{
			if (string.IsNullOrWhiteSpace(subKey))
			{
				throw new ArgumentException("subKey may not be null or empty.");
			}

			if (string.IsNullOrWhiteSpace(name))
			{
				throw new ArgumentException("name may not be null or empty.");
			}

			// The argument checks above sit outside the try, so their exceptions reach the caller,
			// while everything below is logged instead.
			try
			{
				var key = Registry.LocalMachine.OpenSubKey(subKey);
				if (key == null)
				{
					// Thrown inside the try, so a missing key is logged and ends in a null return.
					throw new ApplicationException(string.Format("failed to open registry key  {0}", subKey));
				}

				// A missing name yields null; a value that is not a string makes the cast throw,
				// which is logged and returns null as well.
				return (string)key.GetValue(name);
			}
			catch (Exception ex)
			{
				var log = LogManager.GetLogger("WindowsRegistryFile");
				log.Error("failed to read register", ex);
			}

			return null;
		}

		public void ConfigureOnFailureResume(string serviceName)
		{
			if (string.IsNullOrWhiteSpace(serviceName))
			{
				throw new ArgumentException("service name can not be null or empty.");
			}

			// Opened writable (second argument true) so SetValue can change the service key.
			var key = Registry.LocalMachine.OpenSubKey(string.Format(@"System\ControlSet001\Services\{0}", serviceName), true);
			if (key == null)
			{
				throw new ApplicationException(string.Format(@"failed to open registry key System\ControlSet001\Services\{0}", serviceName));
			}

			//http://msdn.microsoft.com/en-us/library/windows/desktop/ms685126.aspx
			//typedef struct _SERVICE_FAILURE_ACTIONS { 
			//   DWORD dwResetPeriod; 
			//   LPTSTR lpRebootMsg; 
			//   LPTSTR lpCommand; 
			//   DWORD cActions; 
			//   SC_ACTION *lpsaActions;
			//} SERVICE_FAILURE_ACTIONS, *LPSERVICE_FAILURE_ACTIONS;

			//http://msdn.microsoft.com/en-us/library/windows/desktop/ms685939.aspx
			//typedef struct _SC_ACTION {
			//  SC_ACTION_TYPE  Type;
			//  DWORD           Delay;
			// } SC_ACTION;

			var actions = new byte[] { 0x80, 0x51, 0x01, 0x00,
										0x00, 0x00, 0x00, 0x00,
										0x00, 0x00, 0x00, 0x00,
										0x03, 0x00, 0x00, 0x00,
										0x14, 0x00, 0x00, 0x00,
										0x01, 0x00, 0x00, 0x00,
										0x60, 0xEA, 0x00, 0x00,
										0x01, 0x00, 0x00, 0x00,
										0x60, 0xEA, 0x00, 0x00,
										0x01, 0x00, 0x00, 0x00,
										0x60, 0xEA, 0x00, 0x00 };

			// Stored as a binary value, replacing any existing FailureActions value.
			key.SetValue("FailureActions", actions);
		}
	}
}
