using System.Runtime.InteropServices;

namespace LastInputInfo
{
    /// <summary>
    /// The record GetLastInputInfo fills: its own size in bytes, and the tick count of the last input.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct LastInputData
    {
        public int cbSize;
        public uint dwTime;
    }
}
