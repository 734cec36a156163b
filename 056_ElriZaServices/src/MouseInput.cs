using System;
using System.Runtime.InteropServices;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    /// <summary>
    /// Installs a thread-local mouse hook on the creating thread and raises MouseMoved with
    /// WH_MOUSE as the argument on movement or clicks.
    /// </summary>
    public class MouseInput : IDisposable
    {
        // Implement a callback to get mouse data
        public event EventHandler<int> MouseMoved;

        #region static fields

        //The HC_ACTION code indicates that the wParam and lParam parameters contain information about a mouse message.
        private const int HC_ACTION = 0;

        //Constants
        const int MOUSEDEFAULT = 0;
        const int LMOUSEDOWN = 1; 
        const int RMOUSEDOWN = 4;
        /// <summary>
        /// Message values are compared after taking only the low byte of wParam.
        /// </summary>
        const int MOUSEGESTURE = 10; // normal move 0, right click 4

        const int WH_MOUSE = 7;                    //mouse input messages 

        #endregion

        #region Structs
        private struct Point
        {
            public int X;
            public int Y;
        }
        private struct MOUSEHOOKSTRUCT
        {
            public Point pt;
            public IntPtr hwnd;
            public uint wHitTestCode;
            public IntPtr dwExtraInfo;
        }
        #endregion

        private readonly ILogger _logger;
        /// <summary>
        /// Kept in a field so the delegate handed to native code is not garbage-collected while the
        /// hook is installed.
        /// </summary>
        private readonly WindowsHookHelper.HookDelegate mouseDelegate;
        private readonly IntPtr mouseHandle;
        private Point previousMosusePosition;

        private bool disposed;


        /// <summary>
        /// Initializes a new instance of the <see cref="MouseInput"/> class.
        /// </summary>
        public MouseInput()
        {
            _logger = LoggerFactory.Create<MouseInput>();

            // Initialize our mouse hook callback method 
            mouseDelegate = MouseHookDelegate;

            // Set our mouse windows hook 
            mouseHandle = WindowsHookHelper.SetWindowsHookEx(WH_MOUSE, mouseDelegate, IntPtr.Zero, (int)WindowsHookHelper.GetCurrentThreadId());
            // If setting the hook fails, the failure is only logged; the object still works but
            // never raises MouseMoved.
            if (mouseHandle == IntPtr.Zero)
            {
                _logger.Debug("SetWindowsHookEx for keyboard input failed");
            }
        }

        // This is our windows hook callback for handling mouse input
        private IntPtr MouseHookDelegate(int Code, IntPtr wParam, IntPtr lParam)
        {
            // If code is less than 0 we must pass it onto the CallNextHookEx without further processing and must return
            // the value returned by CallNextHookEx
            if (Code<0)
            {
                return WindowsHookHelper.CallNextHookEx(mouseHandle, Code, wParam, lParam);
            }

            // With no subscribers the message is passed straight on without being read.
            if (MouseMoved != null)
            {
                if (Code == HC_ACTION) 
                { 
                    // Retrieve the MOUSEHOOKSTRUCT structure pointed to by lParam.
                    MOUSEHOOKSTRUCT MyMouseHookStruct = (MOUSEHOOKSTRUCT)Marshal.PtrToStructure(lParam, typeof(MOUSEHOOKSTRUCT));

                    // Take the low byte of wParam so that we can check the message
                    int mouse = Convert.ToInt32((byte)wParam.ToInt32());

                    switch (mouse)
                    { 
                        case MOUSEDEFAULT:
                            // Only a real position change raises the event, so repeated messages
                            // at the same point are ignored.
                            if (MyMouseHookStruct.pt.X != previousMosusePosition.X || MyMouseHookStruct.pt.Y != previousMosusePosition.Y)
                            {
                                previousMosusePosition = MyMouseHookStruct.pt;
                                MouseMoved(this, WH_MOUSE);
                            }
                            break;

                        case LMOUSEDOWN:
                        case RMOUSEDOWN:
                        case MOUSEGESTURE:
                            MouseMoved(this, WH_MOUSE);
                            break;
                    }
                }
            }
            // Every message is always passed to the next hook so other hooks on the thread still
            // see it.
            return WindowsHookHelper.CallNextHookEx(mouseHandle, Code, wParam, lParam);
        }


        /// <summary>
        /// Disposes the object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Disposes the object.
        /// </summary>
        /// <param name="disposing">A value indicating whether the object's disposing.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // Unhooks at most once; the disposed flag stops a second call from the finalizer
                // or a repeated Dispose.
                if (mouseHandle != IntPtr.Zero)
                {
                    // Uninstall the mouse hook 
                    WindowsHookHelper.UnhookWindowsHookEx(mouseHandle);
                }

                // Indicate that the instance has been disposed.
                disposed = true;
            }
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="MouseInput"/> class.
        /// </summary>
        ~MouseInput()
        {
            Dispose(false);
        }
    }
}
