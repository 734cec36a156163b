/*
 * Watches window activation on the thread that constructs it by installing a WH_CALLWNDPROCRET
 * hook, which sees each message after a window procedure has handled it. On WM_ACTIVATE it calls
 * the deactivated or activated callback, but only when the state differs from the tracked
 * _IsActiveWindow value. UnloadWindowHandler removes the hook.
 */
using ElriZa.Services.Logging;
using System;
using System.Runtime.InteropServices;

namespace ElriZa.Services
{
    public class WindowHookHandler
    {
	    /// <summary>
	    /// Kept in a field so the delegate handed to native code is not garbage-collected while the
	    /// hook is installed.
	    /// </summary>
	    private readonly HookProc _WinProcessHookDelegate;
	    /// <summary>
	    /// Null means unknown, so the next WM_ACTIVATE of either kind triggers its callback; the
	    /// public setter lets callers reset the state.
	    /// </summary>
	    private bool? _IsActiveWindow;
	    private readonly Func<bool> _NotifyWindowActivatedMethod;
	    private readonly Action _NotifyWindowDeactivatedMethod;
	    private const uint WM_ACTIVATE = 0x0006;
		private readonly IntPtr _winhook;
	    private readonly ILogger _logger;
	    private const int HC_ACTION = 0;
	    private const int WA_INACTIVE = 0;

	    public bool? IsActiveWindow
	    {
			get => _IsActiveWindow;
			set => _IsActiveWindow = value;
	    }

		public WindowHookHandler(Func<bool> notifyWindowActivated, Action notifyWindowDeactivated)
        {
            _logger = LoggerFactory.Create<WindowHookHandler>();

            _NotifyWindowActivatedMethod = notifyWindowActivated;
            _NotifyWindowDeactivatedMethod = notifyWindowDeactivated;

            _WinProcessHookDelegate = WindowProcessHook;
            // A zero module handle with a thread id limits the hook to that thread.
            // GetCurrentThreadId gives the native thread id, which differs from a managed thread
            // id.
            _winhook = SetWindowsHookEx(HookType.WH_CALLWNDPROCRET, _WinProcessHookDelegate, IntPtr.Zero,
                (int)GetCurrentThreadId());
        }

        /// <summary>
        /// Field order mirrors the native CWPRETSTRUCT so that PtrToStructure reads lParam
        /// correctly; reordering the fields would misread them.
        /// </summary>
        private struct CWPRETSTRUCT
        {
            public IntPtr lResult;
            public IntPtr lParam;
            public IntPtr wParam;
            public uint message;
            public IntPtr hWnd;
        };

        private IntPtr WindowProcessHook(int code, IntPtr wParam, IntPtr lParam)
        {
            if (code == HC_ACTION)
            {
                var objUserData =
                    (CWPRETSTRUCT)Marshal.PtrToStructure(lParam, typeof(CWPRETSTRUCT));  //receive user data
	            if (objUserData.message == WM_ACTIVATE)  //in case WM_ACTIVATE (a windows activated)
	            {
		            // The byte cast keeps only the low byte of wParam and drops the minimized flag
		            // in the high word; for example, 0x00010002 becomes 2.
		            var activate = Convert.ToInt32((byte)objUserData.wParam); //  WA_INACTIVE if deactivated, WA_ACTIVE or WA_CLICKACTIVE if activated
                    _logger.Debug($"{DateTime.Now:hh:mm:ss:ff}[AUTOTIME] [Windows hook] activate:{activate}");
                    if (activate == WA_INACTIVE)
		            {
			            if (_IsActiveWindow == null || _IsActiveWindow != null && _IsActiveWindow.Value)
			            {
				            _IsActiveWindow = false;
				            _NotifyWindowDeactivatedMethod.Invoke();
			            }
					}
					else if (_IsActiveWindow == null || _IsActiveWindow != null && !_IsActiveWindow.Value)
		            {
                        // The activated callback's return value becomes the state, so returning
                        // false lets the next activation notify again.
                        _IsActiveWindow = _NotifyWindowActivatedMethod.Invoke();
		            }
                }
            }

            // Every message is passed on to the next hook, whatever this one did.
            return CallNextHookEx(new IntPtr(0), code, wParam, lParam);
        }

        public void UnloadWindowHandler()
        {
            UnhookWindowsHookEx(_winhook);
        }

        [DllImport("user32.dll", EntryPoint = "CallNextHookEx")]
        static extern IntPtr
            CallNextHookEx(IntPtr hhk, int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("kernel32.dll", EntryPoint = "GetCurrentThreadId")]
        static extern uint // DWORD
            GetCurrentThreadId();

        [DllImport("user32.dll", EntryPoint = "SetWindowsHookEx")]
        static extern IntPtr // HHOOK returned
            SetWindowsHookEx(HookType code, HookProc func, IntPtr hInstance, int threadID);

        [DllImport("user32.dll", EntryPoint = "UnhookWindowsHookEx", SetLastError = true)]
        static extern bool
            UnhookWindowsHookEx(IntPtr hhk);

        private delegate IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam);
    }
}
