using System;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.ApplicationInterface
{
    internal static class User32
    {
        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        internal static extern bool IsWindow(IntPtr hWnd);
    }
}
