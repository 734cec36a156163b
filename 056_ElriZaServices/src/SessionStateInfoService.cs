using System;
using System.Runtime.InteropServices;

namespace ElriZa.Services
{
    /// <summary>
    /// Reads whether the current Windows session is locked.
    /// </summary>
    public static class SessionStateInfoService
    {
        private const int WTSSessionInfoEx = 25;
        private const int WTS_SESSIONSTATE_LOCK = 0;
        private const int WTS_SESSIONSTATE_UNLOCK = 1;
        // WTSINFOEXW: Level, then SessionId and SessionState before SessionFlags.
        private const int SessionFlagsOffset = 12;

        [DllImport("wtsapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool WTSQuerySessionInformation(IntPtr hServer, int sessionId, int infoClass, out IntPtr buffer, out int bytesReturned);

        [DllImport("wtsapi32.dll")]
        private static extern void WTSFreeMemory(IntPtr memory);

        /// <summary>
        /// True when locked, false when unlocked, null when the state cannot be read (no session
        /// API on this system, or the session reports an unknown state).
        /// </summary>
        public static bool? IsComputerLocked()
        {
            try
            {
                int sessionId = System.Diagnostics.Process.GetCurrentProcess().SessionId;
                if (!WTSQuerySessionInformation(IntPtr.Zero, sessionId, WTSSessionInfoEx, out IntPtr buffer, out int _))
                {
                    return null;
                }
                try
                {
                    int flags = Marshal.ReadInt32(buffer, SessionFlagsOffset);
                    if (flags == WTS_SESSIONSTATE_LOCK) return true;
                    if (flags == WTS_SESSIONSTATE_UNLOCK) return false;
                    return null;
                }
                finally
                {
                    WTSFreeMemory(buffer);
                }
            }
            catch (Exception ex) when (ex is DllNotFoundException || ex is EntryPointNotFoundException)
            {
                return null;
            }
        }
    }
}
