/*
 * Finds Excel application objects and Excel processes. GetTopApp and GetCurrentApp start from a
 * main window handle, look for a workbook child window and read the Application from that window's
 * native object model; GetTopApp falls back to the Running Object Table. The capability flags read
 * the ExcelApplication held in Globals, and errors turn into false. The process helpers keep only
 * processes that have a main window, and the caller must dispose the Process objects they hand
 * back. Internal Test* properties swap in other lookups for tests.
 */
using BelreVo.Utilities.Office.Excel;
using EvtaTra.Utilities;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;
using Excel = Microsoft.Office.Interop.Excel;
using Microsoft.Office.Interop.Excel;
using System.Linq;

namespace DMUtilities
{
    public static class ExcelUtils
    {
        public const string ProcessName = "EXCEL";
        /// <summary>
        /// Window class that FindWorkbookHwnd matches among a main window's children.
        /// </summary>
        public const string WorkbookWindowClass = "EXCEL7";

        #region Process count
        public static int GetProcessCount()
        {
            // Counts every EXCEL process in the session, whether or not it has a window.
            Process[] existingprocs = ProcessThreadingHelper.GetProcessesForCurrentSessionByName(ProcessName);
            return existingprocs.Length;
        }
        #endregion

        #region GetAppObjectFromCOM
        public static Excel.Application GetTopApp()
        {
            // Get the topmost active instance HWND which we need to get access to the current workbook, app, etc.
            var topHwnd = GetTopMainHwnd();
            // GetAppFromHwnd logs errors and returns null when no workbook child is found or the
            // accessibility call fails.
            var app = GetAppFromHwnd(topHwnd);

            // need to fall back to the ROT.

            if (app == null)
            {
                // Marshal.GetActiveObject throws a COMException when no instance is registered, so
                // this method throws when both lookups fail.
                object appObj = Marshal.GetActiveObject("Excel.Application");
                app = appObj as Excel.Application;
            }

            if (app != null)
            {
                // Try to un-minimize because Excel will throw an error if we're doing any Windows.XYZ processing on the app
                if (app.WindowState == Excel.XlWindowState.xlMinimized)
                    app.WindowState = Excel.XlWindowState.xlNormal;
            }
            return app;
        }

        /// <summary>
        /// When set, this value replaces IsDynamicArrayAware, so tests need no Excel process; null
        /// means read the live value.
        /// </summary>
        internal static bool? TestIsDynamicArrayAware
        {
            get;
            set;
        }

        // NOTE: Only if this is DynamicArrayAware can we double-click the plot button.  Otherwise, it will crash.
        public static bool IsDynamicArrayAware
        {
            get
            {
                try
                {
                    if (TestIsDynamicArrayAware.HasValue)
                    {
                        return TestIsDynamicArrayAware.Value;
                    }

                    // Globals.ExcelApplication is null unless Globals.OfficeApplication holds an
                    // ExcelApplication. The throw sends that case to the catch, which logs it and
                    // returns false.
                    var excelApp = Globals.ExcelApplication ?? throw new InvalidOperationException($"Cannot check whether current Excel process is dynamic array aware unless we are running in that Excel process");

                    return excelApp.IsDynamicArrayAware;
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }

                return false;
            }
        }

        public static bool HasNewChartCrashFix
        {
            get
            {
                try
                {
                    // Same pattern as IsDynamicArrayAware, but with no test override.
                    var excelApp = Globals.ExcelApplication ?? throw new InvalidOperationException($"Cannot check whether current Excel process has new chart type crash fix unless we are running in that Excel process");

                    return excelApp.HasNewChartCrashFix;
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                }

                return false;
            }
        }

        public static bool DoesVisibleWindowExist()
        {
            var intPtr = IntPtr.Zero;
            // Each pass hands FindWindowEx the previous handle so the search goes on after it. The
            // loop ends when FindWindowEx returns zero, and it returns true at the first visible
            // XLMAIN window.
            do
            {
                intPtr = Win.FindWindowEx(IntPtr.Zero, intPtr, "XLMAIN", null);

                if (Win.IsWindowVisible(intPtr))
                    return true;
            } while (intPtr != IntPtr.Zero);

            return false;
        }

        public static bool IsExcelSdi()
        {
            try
            {
                var currentApplication = GetCurrentApp();
                // SDI is the inverse of IsMultiDocumentInterface for the app behind this process's
                // main window. Any exception is logged and gives false.
                return !new ExcelApplication(currentApplication).IsMultiDocumentInterface;
            }
            catch (Exception exception)
            {
                Logger.LogError("SDI check failed", exception);
                return false;
            }
        }

        public static bool IsActiveExcelInEditMode()
        {
            var excelApp = ExcelApplication.GetActiveApplication();
            // A missing active application counts as not in edit mode.
            return excelApp?.IsInEditMode ?? false;
        }

        #endregion

        #region UTILITIES

        public static IntPtr GetTopMainHwnd()
        {
            // Gives the top-level XLMAIN window that FindWindow finds, or IntPtr.Zero if there is
            // none.
            return Win.FindWindow("XLMAIN", null);
        }

        public static Excel.Application GetCurrentApp()
        {
            // Uses the main window of the process running this code, so it yields an application
            // only for a window that has an EXCEL7 child.
            return GetAppFromHwnd(Process.GetCurrentProcess().MainWindowHandle);
        }

        public static Excel.Application GetAppFromHwnd(IntPtr hwnd)
        {
            object ppvObject = null;
            try
            {
                var mainChildHwnd = new IntPtr(0);
                // FindWorkbookHwnd runs for each child window. It writes the first EXCEL7 handle
                // into mainChildHwnd and stops the walk. If none matches, the handle stays zero.
                Win.EnumChildWindows(hwnd, FindWorkbookHwnd, ref mainChildHwnd);

                // For some reason, we need to get a child window of type "EXCEL7" (aka Workbook) and then call
                // get its WINDOW object, which has an application reference.
                // Keep in mind the main XLMAIN window does work either.
                if (mainChildHwnd != IntPtr.Zero)
                {
                    var iidWindow = new Guid("{00020400-0000-0000-C000-000000000046}");
                    // A non-negative HRESULT means success, and ppvObject then holds the workbook
                    // window's object.
                    if (Win.AccessibleObjectFromWindow(mainChildHwnd, Win.OBJID_NATIVEOM, ref iidWindow, ref ppvObject) >= 0)
                    {
                        var window = (Microsoft.Office.Interop.Excel.Window)ppvObject;
                        // Only the Window object is released in finally. The Application returned
                        // here is left for the caller.
                        return window.Application;
                    }
                }
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
            finally
            {
                // ReleaseIfNotNull does nothing for null or non-COM values, so this runs even when
                // no object was obtained.
                ComObjectReleaser.ReleaseIfNotNull(ppvObject);
            }
            return null;
        }

        private static bool FindWorkbookHwnd(IntPtr hwndChild, ref IntPtr lParam)
        {
            var stringBuilder = new StringBuilder(128);
            Win.GetClassName(hwndChild, stringBuilder, 128);
            // The name is read into a 128-character buffer and must equal EXCEL7 exactly.
            // Returning false ends the enumeration at the first match.
            if (stringBuilder.ToString() == WorkbookWindowClass)
            {
                lParam = hwndChild;
                return false;
            }
            return true;
        }
        #endregion

        /// <summary>
        /// For use with determining whether to open macro-enabled Books in
        /// the current instance. Indirectly avoids dismissal of thumbnail
        /// preview in Excel 2010 per DRW-9191.
        /// </summary>
        public static void MoveActiveCellDown(this Excel.Application excelApp)
        {
            try
            {
                // Offset[1, 0] means one row down in the same column, so B3 selects B4. Any
                // failure, such as no active cell, is logged.
                excelApp.ActiveCell.Offset[1, 0].Select();
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        internal static Func<string, Process[]> TestGetProcessesByNameFunction
        {
            get;
            set;
        }

        /// <summary>
        /// Uses the test override when set, otherwise the session-scoped lookup by name.
        /// </summary>
        internal static Func<string, Process[]> GetProcessesByNameFunction =>
            (TestGetProcessesByNameFunction != null) ?
            TestGetProcessesByNameFunction :
            ProcessThreadingHelper.GetProcessesForCurrentSessionByName;

        internal static Func<Process, IntPtr> TestWindowHandleFunction
        {
            get;
            set;
        }

        /// <summary>
        /// Uses the test override when set, otherwise Process.MainWindowHandle.
        /// </summary>
        public static Func<Process, IntPtr> WindowHandleFunction =>
            (TestWindowHandleFunction != null) ?
            TestWindowHandleFunction :
            GetMainWindowHandle; // function pointer to a private method

        private static IntPtr GetMainWindowHandle(Process process)
        {
            return process.MainWindowHandle;
        }

        public static List<Process> GetUIProcessList()
        {
            try
            {
                var result = new List<Process>();
                var existingProcesses = GetProcessesByNameFunction.Invoke(ProcessName);
                foreach (var proc in existingProcesses)
                {
                    // Processes without a main window are disposed at once. The kept ones belong
                    // to the caller, who should pass the list to DisposeListOfProcesses. Any
                    // exception gives null.
                    if (WindowHandleFunction.Invoke(proc) != IntPtr.Zero)
                        result.Add(proc);
                    else
                        proc.Dispose();
                }

                return result;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
                return null;
            }
        }

        public static int NumberOfUIProcesses()
        {
            List<Process> uiProcesses = null;
            try
            {
                uiProcesses = GetUIProcessList();
                // Returns 0 both when no windowed process exists and when listing failed. The
                // finally disposes the list, so only the count leaves this method.
                return uiProcesses == null ? 0 : uiProcesses.Count;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
                return 0;
            }
            finally
            {
                DisposeListOfProcesses(uiProcesses);
            }
        }

        public static void DisposeListOfProcesses(List<Process> processes)
        {
            // Accepts null, which is what GetUIProcessList returns on failure.
            if (processes != null)
                foreach (var process in processes) process.Dispose();
        }

        public static IntPtr GetWindowHandleForSingleUIProcess()
        {
            var uiProcesses = new List<Process>();
            try
            {
                uiProcesses = GetUIProcessList();
                if (uiProcesses == null || uiProcesses.Count == 0)
                    return IntPtr.Zero;

                // Two or more windowed processes count as ambiguous. The throw is caught below and
                // logged, and the method returns IntPtr.Zero.
                if (uiProcesses.Count > 1)
                    throw new Exception("More than one UI process.");

                var windowHandle = IntPtr.Zero;
                if (WindowHandleFunction.Invoke(uiProcesses.First()) != IntPtr.Zero)
                {
                    // The handle is read through WindowHandleFunction again, so a test override
                    // decides both the filter and the returned value.
                    windowHandle = WindowHandleFunction.Invoke(uiProcesses.First());
                }

                return windowHandle;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
                return IntPtr.Zero;
            }
            finally
            {
                //Win32 Apps use proc IDs instead of PIDs. Need to call dispose or we'll have a handle leak
                DisposeListOfProcesses(uiProcesses);
            }
        }
    }
}
