using System.Windows.Forms;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OneNote
{
    /// <summary>
    /// Adapts a raw window handle to IWin32Window so it can serve as a message box owner.
    /// </summary>
    public class WindowWrapper : IWin32Window
    {
        private nint _hwnd;

        public WindowWrapper(nint hwnd)
        {
            this._hwnd = hwnd;
        }
        public nint Handle => this._hwnd;
    }

    public class OneNoteWindowHelper
    {
        /// <summary>
        /// Resolved once per process in the static constructor; null when OneNote's window could
        /// not be read.
        /// </summary>
        private static readonly WindowWrapper _windowWrapper;

        /// <summary>
        /// Note that we were unable to grab the OneNote window. (MessageBox.Show will use null in this case)
        /// This case will result in a bug if a certain series of events happen. (such as the user selecting other windows)
        /// causes the MessageBox to end up in the background behind the application.
        /// </summary>
        static OneNoteWindowHelper()
        {
            // MessageBox.Show will still end up on a non-modal (non-interactive) window if window retrieval fails
            try
            {
                LateBoundOneNote onenote = new LateBoundOneNote();
                // The handle arrives from COM as ulong and goes through Int64 to build an IntPtr;
                // Convert.ToInt64 throws if the value exceeds Int64.MaxValue, which lands in the
                // catch below.
                _windowWrapper = new WindowWrapper(new System.IntPtr(System.Convert.ToInt64(onenote.GetWindowHandle())));
            }
            catch (System.Exception ex)
            {
                _windowWrapper = null;
                Log.Warn("Unable to get OneNote window. The message box may appear in the background.", ex);
            }
        }

        public static void ShowMessage(string message)
        {
            // With a null owner, the message box is not tied to the OneNote window.
            MessageBox.Show(_windowWrapper, message, "BelreVo", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        public static void ShowError(string error)
        {
            MessageBox.Show(_windowWrapper, error, "BelreVo", MessageBoxButtons.OK, MessageBoxIcon.Stop);
        }
    }
}
