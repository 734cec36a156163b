/*
 * Tracks when user input was last seen. The constructor subscribes one handler to both the
 * keyboard and the mouse events, each event overwrites the stored time and type code, and
 * GetLastInputInfo returns a fresh snapshot of them.
 */
namespace ElriZa.Services
{
    using System;

    public class LastInputTimeService
    {
        private const int WH_MOUSE = 7;

        private const int WH_KEYBOARD = 2;

        /// <summary>
        /// Until any event fires, the time is the construction time and the type is mouse.
        /// </summary>
        private DateTime _lastInputTime = DateTime.Now;

        private int _inputType = WH_MOUSE;

        private KeyboardInput _keyboardInput = new KeyboardInput();

        private MouseInput _mouseInput = new MouseInput();

        public LastInputTimeService()
        {
            _keyboardInput.KeyBoardKeyPressed += InputDetectedHandler;
            _mouseInput.MouseMoved += InputDetectedHandler;
        }

        private void InputDetectedHandler(object sender, int inputType)
        {
            _lastInputTime = DateTime.Now;
            _inputType = inputType;
        }

        public LastInputInfo GetLastInputInfo()
        {
            return new LastInputInfo()
            {
                LastInputTime = _lastInputTime,
                InputType = _inputType == WH_MOUSE ? "mouse" : "keyboard"
            };
        }
    }
}
