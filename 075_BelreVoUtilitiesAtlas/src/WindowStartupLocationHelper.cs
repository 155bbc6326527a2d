using System;
using System.Windows;
using System.Windows.Interop;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Places a window at the centre of its owner window (a native handle, such as Office's main
    /// window) once the window has its handle and size.
    /// </summary>
    public class WindowStartupLocationHelper
    {
        private const uint SWP_NOSIZE = 0x0001;
        private const uint SWP_NOZORDER = 0x0004;
        private const uint SWP_NOACTIVATE = 0x0010;

        private readonly Window _window;
        private readonly IntPtr _ownerHandle;

        public WindowStartupLocationHelper(Window window, IntPtr ownerHandle)
        {
            _window = window;
            _ownerHandle = ownerHandle;
            _window.SourceInitialized += Window_SourceInitialized;
        }

        private void Window_SourceInitialized(object sender, EventArgs e)
        {
            _window.SourceInitialized -= Window_SourceInitialized;
            try
            {
                IntPtr handle = new WindowInteropHelper(_window).Handle;
                WinApi.RECT rect = WinApi.GetWindowRect(handle);
                CenterRectangleOnParent(ref rect, _ownerHandle);
                WinApi.SetWindowPos(handle, IntPtr.Zero, rect.Left, rect.Top, 0, 0, SWP_NOSIZE | SWP_NOZORDER | SWP_NOACTIVATE);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Moves the rectangle, keeping its size, so that its centre is the centre of the parent
        /// window (screen pixels).
        /// </summary>
        public static void CenterRectangleOnParent(ref WinApi.RECT rect, IntPtr parentHandle)
        {
            WinApi.RECT parent = WinApi.GetWindowRect(parentHandle);
            int width = rect.Width;
            int height = rect.Height;
            rect.Left = parent.Left + (parent.Width - width) / 2;
            rect.Top = parent.Top + (parent.Height - height) / 2;
            rect.Right = rect.Left + width;
            rect.Bottom = rect.Top + height;
        }
    }
}
