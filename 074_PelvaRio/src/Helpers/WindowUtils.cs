/*
 * Moves a WPF window so that its native bounds fit inside the working area of the screen it is on.
 * The native rectangle is read once, and each edge is compared against it in turn. Example: with a
 * bottom edge at 1100 and a working-area bottom at 1040, Top drops by 60.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Interop;

namespace PelvaRio.Helpers
{
    class WindowUtils
    {
        /// <summary>
        /// Ensures that a window does not exceed the left, right, top, or bottom of its screen
        /// </summary>
        /// <param name="window">Window to ensure visibility</param>
        public static void EnsureVisible(Window window)
        {
            var handle = new WindowInteropHelper(window).Handle;
            // If the native rectangle cannot be read, the window is left where it is.
            if (!User32.GetWindowRect(handle, out ManagedRect rect)) 
            {
                return;
            }

            var scr = Screen.FromHandle(handle);
            if (rect.Bottom > scr.WorkingArea.Bottom)
            {
                // Decrease Top
                window.Top -= rect.Bottom - scr.WorkingArea.Bottom;
            }
            
            
            // This check uses the rectangle as first read, not the position after the bottom
            // shift.
            if (rect.Top < scr.WorkingArea.Top)
            {
                // Increase Top
                window.Top += scr.WorkingArea.Top - rect.Top;
            }
            
            if (rect.Left < scr.WorkingArea.Left)
            {
                // Increase Left
                window.Left += scr.WorkingArea.Left - rect.Left;
            }
            
            if (rect.Right > scr.WorkingArea.Right) 
            {
                // Decrease Left
                window.Left -= rect.Right - scr.WorkingArea.Right;
            }
        }

        /// <summary>
        /// The field order Left, Top, Right, Bottom matches the native RECT layout that
        /// GetWindowRect fills.
        /// </summary>
        internal struct ManagedRect
        {
            public int Left;
            public int Top;
            public int Right;
            public int Bottom;
        }
        public static class User32
        {
            [DllImport("User32.dll", SetLastError = true)]
            public static extern bool GetWindowRect(
                IntPtr hWnd, out ManagedRect rect);
        }
    }
}
