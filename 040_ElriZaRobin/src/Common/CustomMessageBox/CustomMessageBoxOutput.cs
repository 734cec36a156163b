/*
 * Result handed back to the caller after a message box button is pressed.
 */
namespace ElriZa.Robin.Common.CustomMessageBox
{
    public class CustomMessageBoxOutput
    {
        public bool Status { get; set; }

        public CustomMessageBoxResult Result { get; set; }
    }
}
