/*
 * Static window and JSON helpers: one strips the minimize button from a WPF window's style, the
 * other picks the JSON formatting used for reports.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using BelreVo.Utilities.Atlas;

//Json Newtonsoft
using Newtonsoft.Json;

using System.Runtime.InteropServices;

namespace QuickReportUI
{
    class mainHelpers
    {
        public static void DisableMinimizeButton(Window wnd)
        {
            // Handle is zero until the window's native handle exists, so this must run after the
            // window is created.
            IntPtr hwnd = new WindowInteropHelper(wnd).Handle;
            var value = WinApi.GetWindowLongPtr(hwnd, WinApi.GWL_STYLE);
            // The style value is read as 64 or 32 bits to match the process, and only the
            // WS_MINIMIZEBOX bits are cleared.
            long style = ((IntPtr.Size == 8) ? value.ToInt64() : value.ToInt32()) & ~WinApi.WS_MINIMIZEBOX;
            WinApi.SetWindowLongPtr(new HandleRef(wnd, hwnd), WinApi.GWL_STYLE, new IntPtr(style));
        }

        //Json Helpers

        //Utilities && constants to indent Json Reports Strings for debugging purpose 
        #region Debug
        public static Formatting GetJsonFormatting()
        {
            // None produces unindented JSON.
            return Formatting.None;
        }
        #endregion
    }
}
