using System;
using System.Runtime.InteropServices;

namespace ElriZa.Services
{
    /// <summary>
    /// Raw Win32 hook imports taking an integer hook type. The caller keeps the delegate alive
    /// while hooked.
    /// </summary>
    public class WindowsHookHelper
    {
        /// <summary>
        /// This method is used to step forward into the next item by reference of a pointer
        /// </summary>
        /// <param name="hHook">Hook handle</param>
        /// <param name="nCode">Action code that code execute</param> 
        /// <param name="wParam">System params maybe you no need use it</param>
        /// <param name="lParam">System params maybe you no need use it</param>
        [DllImport("User32.dll")]
        public static extern IntPtr CallNextHookEx(
            IntPtr hHook,
            int nCode,
            IntPtr wParam,
            IntPtr lParam
        );

        /// <summary>
        /// This method is used to remove the procedure from hook chain
        /// </summary>
        /// <param name="hHook">Hook handle</param> 
        [DllImport("User32.dll")]
        public static extern IntPtr UnhookWindowsHookEx(
            IntPtr hHook
        );

        /// <summary>
        /// This method is hook start function
        /// </summary>
        /// <param name="idHook">Hook type</param>
        /// <param name="lpfn">Hook callback procedure</param>
        /// <param name="hmod">Hook DLL module hook</param>
        /// <param name="dwThreadId">Hook thread ID</param>
        [DllImport("User32.dll")]
        public static extern IntPtr SetWindowsHookEx(int idHook, HookDelegate lpfn, IntPtr hmod, int dwThreadId );
        /// <summary>
        /// Matches the native hook procedure signature: code, wParam, lParam.
        /// </summary>
        public delegate IntPtr HookDelegate(int Code, IntPtr wParam, IntPtr lParam);

        [DllImport("kernel32.dll")]
        public static extern uint GetCurrentThreadId();
    }
}
