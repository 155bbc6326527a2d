/*
 * Declares the user32 functions the hosted windows call: IsWindow tests a handle, and SetWindowPos
 * moves or resizes one, with flags that keep its Z order and activation unchanged.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.ApplicationInterface
{
    internal static class User32
    {
        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        internal static extern bool IsWindow(IntPtr hWnd);

        internal const uint SWP_NOZORDER = 0x0004;
        internal const uint SWP_NOACTIVATE = 0x0010;

        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        internal static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int x, int y, int width, int height, uint flags);
    }
}
