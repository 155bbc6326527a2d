/*
 * Finds every top-level window whose class name is XLMAIN, MS-SDIa or MS-SDIb and wraps each one
 * in an ExcelWindow tied to a single WPF dialog, so activating or closing those windows brings the
 * dialog back to the front. The enumeration runs once, in the constructor; Dispose releases each
 * wrapped handle, which ends the interception.
 */
using System;
using System.Windows; 
using System.Text;
using System.Collections.Generic;

namespace QuickReportUI
{
    class ExcelWindowList : IDisposable
    {
        List<ExcelWindow> _lsExcelWindow = new List<ExcelWindow>();

        Window dialog;

        public ExcelWindowList(Window dialog_)
        {
            dialog = dialog_;
            BelreVo.Utilities.Atlas.WinApi.EnumWindows(AddXLWindow, System.IntPtr.Zero);
        }

        bool AddXLWindow(IntPtr hwnd, IntPtr lParam)
        {
            if ((GetClassName(hwnd) == "XLMAIN" || GetClassName(hwnd) == "MS-SDIa" || GetClassName(hwnd) == "MS-SDIb"))
            {
                _lsExcelWindow.Add(new ExcelWindow(hwnd, dialog));
            }
            // Returning true keeps EnumWindows going through all remaining windows.
            return (true);
        }

        String GetClassName(IntPtr hWnd)
        {
            try
            {
                StringBuilder sb = new StringBuilder(256);
                // Returns an empty string when the class name can't be read or the call throws.
                return (BelreVo.Utilities.Atlas.WinApi.GetClassName(hWnd, sb, sb.Capacity) > 0) ? sb.ToString() : "";
            }
            catch (System.Exception)
            {
            }

            return ("");
        }

        void IDisposable.Dispose()
        {
            if(_lsExcelWindow != null)
            foreach(ExcelWindow ew in _lsExcelWindow)
            {
                ew.ReleaseHandle();
            }
        }
    }

}
