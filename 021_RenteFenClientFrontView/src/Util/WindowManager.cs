/*
 * Raises a form above non-topmost windows through direct user32 calls, with the final positioning
 * call flagged not to activate the form.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace RenteFen.Client.FrontView.Util
{
    static class WindowManager
    {
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        static extern bool SetWindowPos(int hWnd, int hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags);

        const int ShowAsTopMost = -1;

        const UInt32 SWP_NOACTIVATE = 0x0010;

        public static void ShowInactiveTopmost(Form frm)
        {
            ShowWindow(frm.Handle, 4);

            // A value of -1 as the insert-after handle makes the window topmost. The form's
            // current position and size are passed back unchanged.
            SetWindowPos(frm.Handle.ToInt32(), ShowAsTopMost, frm.Left, frm.Top , frm.Width, frm.Height, SWP_NOACTIVATE);
        }
    }
}
