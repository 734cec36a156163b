/*
 * Reads string values from the local machine's registry and writes service settings under a
 * service's key in ControlSet001. ReadLocalMachineRegistry validates its arguments, reads one
 * value, and logs rather than throws on any failure after validation. The three Read...Path
 * methods are shortcuts over the same subkey. ConfigureRecoveryAction and SetDelayedAutoStart each
 * open the service key writable, set one value and log any failure.
 */
using log4net;
using Microsoft.Win32;
using System;

namespace BrataNia.Client.Sync.Helper
{
    public static class RegistryHelper
    {
        /// <summary>
        /// Subkey of HKEY_LOCAL_MACHINE that holds the values named by the three constants below.
        /// </summary>
        public static readonly string LeapSubKey = @"SOFTWARE\Leap Legal Software\";

        public static readonly string ExpediteAppPath = "ExpediteAppPath";

        public static readonly string ExpediteDataPath = "ExpediteDataPath";

        public static readonly string ClientDataPath = "NetClientData";

        /// <summary>
        /// Returns the value cast to T. It returns default(T), which is null for string, when the
        /// key is missing, the cast fails or the read throws. Null or empty arguments are checked
        /// before the try, so their ArgumentException reaches the caller.
        /// </summary>
        public static T ReadLocalMachineRegistry<T>(string subKey, string name)
        {
            if (string.IsNullOrEmpty(subKey))
            {
                throw new ArgumentException("subKey can not be null or empty");
            }

            if (string.IsNullOrEmpty(name))
            {
                throw new ArgumentException("name can not be null or empty");
            }

            try
            {
                var key = Registry.LocalMachine.OpenSubKey(subKey);
                if (key == null)
                {
                    // Thrown only to reach the catch below, which logs it and falls through to
                    // return default(T).
                    throw new ApplicationException(string.Format("failed to open registry key  {0}", subKey));
                }

                // A missing value name gives null, which casts to null for a reference type T; for
                // a value type T, unboxing null throws and is caught. A stored value of another
                // type throws InvalidCastException, which is also caught.
                return (T) key.GetValue(name);
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("RegistryHelper").Error("failed to read register", ex);
            }

            return default(T);
        }

        public static string ReadExpediteAppPath()
        {
            return ReadLocalMachineRegistry<string>(LeapSubKey, ExpediteAppPath);
        }

        public static string ReadExpediteDataPath()
        {
            return ReadLocalMachineRegistry<string>(LeapSubKey, ExpediteDataPath);
        }

        public static string ReadClientDataPath()
        {
            return ReadLocalMachineRegistry<string>(LeapSubKey, ClientDataPath);
        }

        /// <summary>
        /// Configures recovery action for a service.
        ///     First failure   -> restart after 1min
        ///     Second failure  -> restart after 1min
        ///     Third failure   -> restart after 1min
        /// </summary>
        public static void ConfigureRecoveryAction(string serviceName)
        {
            try
            {
                // Opened with write access, which the SetValue call below needs.
                var serviceKey =
                    Registry.LocalMachine.OpenSubKey(string.Format(@"System\ControlSet001\Services\{0}", serviceName),
                        true);
                if (serviceKey == null)
                {
                    throw new ApplicationException(string.Format(@"failed to open registry key System\ControlSet001\Services\{0}",
                        serviceName));
                }

                byte[] config = new byte[]
                {
                    128, 81, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, //dword reset period (1 day); two reserved dwords
                    3, 0, 0, 0, //dword number of action (=3);
                    20, 0, 0, 0, //dword reserved
                    1, 0, 0, 0, 96, 234, 0, 0, //SC_ACTION_RESTART = 1; 60000ms = 1min
                    1, 0, 0, 0, 96, 234, 0, 0,
                    1, 0, 0, 0, 96, 234, 0, 0
                };
                // Stored as a binary value because the argument is a byte array. Any failure,
                // including missing rights, is only logged, so the caller cannot tell whether
                // recovery was configured.
                serviceKey.SetValue("FailureActions", config);
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("RegistryHelper").Error(ex);
            }
        }

        public static void SetDelayedAutoStart(string serviceName)
        {
            try
            {
                var serviceKey =
                    Registry.LocalMachine.OpenSubKey(string.Format(@"System\ControlSet001\Services\{0}", serviceName),
                        true);
                if (serviceKey == null)
                {
                    throw new ApplicationException(string.Format(@"failed to open registry key System\ControlSet001\Services\{0}",
                        serviceName));
                }

                // Stores DWORD 1 under the service key. As in ConfigureRecoveryAction, any failure
                // is only logged.
                serviceKey.SetValue("DelayedAutostart", 1, RegistryValueKind.DWord);
            }
            catch (Exception ex)
            {
                LogManager.GetLogger("RegistryHelper").Error(ex);
            }
        }
    }
}
