/*
 * Reports how long the user has been idle, in whole seconds, or null when the Windows call fails.
 */
using System;
using System.Runtime.InteropServices;

namespace LastInputInfo
{
    public class LastInputQuery
    {
        [DllImport("user32.dll", EntryPoint="GetLastInputInfo")]
        private static extern bool GetLastInputInfo(ref LastInputData lastInput);

        public static TimeSpan? GetLastInputTime()
        {
            LastInputData lastInput = new LastInputData();
            // GetLastInputInfo needs cbSize set to the structure's size before the call.
            lastInput.cbSize  = Marshal.SizeOf(lastInput);
            lastInput.dwTime  = 0;

            if (GetLastInputInfo(ref lastInput))
            {
                uint lastInputTick = lastInput.dwTime;
                // Unchecked uint subtraction survives tick wraparound: now 100, last input
                // 4294967196 gives 200 ms.
                long idleTime      = unchecked((uint)Environment.TickCount - lastInputTick);
                return new TimeSpan(0, 0, (int)(idleTime / 1000));
            }
            return null;
        }
    }
}
