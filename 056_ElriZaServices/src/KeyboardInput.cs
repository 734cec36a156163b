using System;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    /// <summary>
    /// Installs a thread-local keyboard hook on the creating thread and raises KeyBoardKeyPressed
    /// with WH_KEYBOARD as the argument on each key message; the keyboard twin of MouseInput.
    /// </summary>
    public class KeyboardInput : IDisposable
    {
        public event EventHandler<int> KeyBoardKeyPressed;

        private const int HC_ACTION = 0;
        const int WH_KEYBOARD = 2;

        private readonly ILogger _logger;
        private readonly WindowsHookHelper.HookDelegate keyboardDelegate;
        private readonly IntPtr keyboardHandle;
        private bool disposed;

        public KeyboardInput()
        {
            _logger = LoggerFactory.Create<KeyboardInput>();
            keyboardDelegate = KeyboardHookDelegate;
            keyboardHandle = WindowsHookHelper.SetWindowsHookEx(WH_KEYBOARD, keyboardDelegate, IntPtr.Zero, (int)WindowsHookHelper.GetCurrentThreadId());
            if (keyboardHandle == IntPtr.Zero)
            {
                _logger.Debug("SetWindowsHookEx for keyboard input failed");
            }
        }

        private IntPtr KeyboardHookDelegate(int Code, IntPtr wParam, IntPtr lParam)
        {
            if (Code == HC_ACTION)
            {
                KeyBoardKeyPressed?.Invoke(this, WH_KEYBOARD);
            }
            return WindowsHookHelper.CallNextHookEx(keyboardHandle, Code, wParam, lParam);
        }

        public void Dispose()
        {
            if (!disposed)
            {
                if (keyboardHandle != IntPtr.Zero)
                {
                    WindowsHookHelper.UnhookWindowsHookEx(keyboardHandle);
                }
                disposed = true;
            }
        }
    }
}
