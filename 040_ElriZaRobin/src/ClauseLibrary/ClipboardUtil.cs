using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace ElriZa.Robin.ClauseLibrary
{
    /// <summary>
    /// Clipboard calls that tolerate the clipboard being held open for a moment by another
    /// program.
    /// </summary>
    public static class ClipboardUtil
    {
        private const int Attempts = 5;

        /// <summary>
        /// Empties the clipboard, trying again briefly while another program holds it; gives up
        /// silently after the last attempt, as the clipboard content is only left-over data.
        /// </summary>
        public static void ClearClipboard()
        {
            for (var attempt = 1; attempt <= Attempts; attempt++)
            {
                try
                {
                    Clipboard.Clear();
                    return;
                }
                catch (ExternalException) when (attempt < Attempts)
                {
                    Thread.Sleep(50);
                }
                catch (ExternalException)
                {
                }
            }
        }
    }
}
