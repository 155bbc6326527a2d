/*
 * Finds the handle of a top-level window with the Office main window class and a given caption. If
 * ExcelApplication exists it is asked first, and its handle is accepted only when the class name
 * matches. Otherwise, top-level windows of that class are scanned for the first whose title starts
 * with the caption, and that window is accepted only if it belongs to the current process.
 * IntPtr.Zero means nothing qualified or an error was logged.
 */
using System;
using System.Diagnostics;
using System.Text;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Popout
{
    public static class WindowFromCaption
    {
        public static IntPtr FindWindowFromCaption(string newWindowTitle)
        {
            var hwnd = FindWindowWithCaption(Globals.OfficeAppInfo.MainWindowClassName, newWindowTitle);
            if (hwnd == IntPtr.Zero)
            {
                hwnd = FindTopWindowWithCaptionStartingWith(Globals.OfficeAppInfo.MainWindowClassName, newWindowTitle);
            }
            return hwnd;
        }

        private static bool VerifyClassName(string className, IntPtr window)
        {
            // GetClassName fills at most 128 characters, so a longer class name is cut short and
            // cannot compare equal.
            var sb = new StringBuilder(128);
            WinApi.GetClassName(window, sb, 128);
            return sb.ToString() == className;
        }

        
        private static IntPtr FindWindowWithCaption(string className, string text)
        {
            try
            {
                if (Globals.ExcelApplication != null)
                {
                    // A handle whose class does not match is only logged, and the search falls
                    // through to IntPtr.Zero.
                    var hwnd = Globals.ExcelApplication.GetWindow(text);
                    if (!VerifyClassName(className, hwnd))
                    {
                        TPLogger.Warn("Found window which was not the correct class");
                    }
                    else
                    {
                        return hwnd;
                    }
                }

            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            return IntPtr.Zero;
        }


        

        private static IntPtr FindTopWindowWithCaptionStartingWith(string className, string text)
        {
            try
            {

                var hwnd = IntPtr.Zero;
                while (true)
                {
                    // With parent IntPtr.Zero, each call returns the next top-level window of the
                    // class after the previous handle; IntPtr.Zero marks the end.
                    hwnd = WinApi.FindWindowEx(IntPtr.Zero, hwnd, className, IntPtr.Zero);
                    if (hwnd == IntPtr.Zero)
                        break;
                    var wndTitle = WinApi.GetWindowTitle(hwnd);
                    // A prefix match, so a caption followed by extra text still matches.
                    if (wndTitle.StartsWith(text))
                        break;
                }
                if (hwnd != IntPtr.Zero)
                {
                    uint processId = 0;
                    WinApi.GetWindowThreadProcessId(hwnd, out processId);

                    // Only the first prefix match is checked. If it belongs to another process,
                    // IntPtr.Zero is returned even when a later window would qualify.
                    if (processId != Process.GetCurrentProcess().Id)
                    {
                        TPLogger.Warn("Found window with title " + WinApi.GetWindowTitle(hwnd) + " which was not in correct process" );
                    }
                    else
                    {
                        return hwnd;
                    }
                    
                } else
                    TPLogger.Warn("Could not find window with class name " + className + " and caption " + text);

            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            return IntPtr.Zero;
        }

        
    }
}   
