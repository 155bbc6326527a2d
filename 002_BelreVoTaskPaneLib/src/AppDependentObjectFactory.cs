using BelreVo.Interop.CoiDirector;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.Word;
using Microsoft.Office.Interop.Excel;
using System;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Create AppDependentObjects.
    /// </summary>
    public static class AppDependentObjectFactory
    {
        /// <summary>
        /// Create new ExcelIsActiveWorkbookEmbeddedMonitor.
        /// </summary>
        /// <returns></returns>
        public static ExcelIsActiveWorkbookEmbeddedMonitor NewExcelIsActiveWorkbookEmbeddedMonitor()
        {
            // ExcelAppRef throws NullReferenceException when there is no application and
            // InvalidCastException when it isn't Excel, so check IsAppAvailable first. Factories
            // built on Globals.ExcelApplication do no such check.
            return new ExcelIsActiveWorkbookEmbeddedMonitor(ExcelAppRef);
        }

        /// <summary>
        /// Create new ExcelMonitor.
        /// </summary>
        /// <returns></returns>
        public static ExcelMonitor NewExcelMonitor()
        {
            return new ExcelMonitor(Globals.ExcelApplication);
        }

        /// <summary>
        /// Create new ExcelMonitor(ExcelRangeMonitor).
        /// </summary>
        /// <returns></returns>
        public static ExcelMonitor NewExcelRangeMonitor()
        {
            return new ExcelRangeMonitor(Globals.ExcelApplication);
        }

        /// <summary>
        /// Create new ExcelMonitor(ExcelRangeAndActiveCellMonitor).
        /// </summary>
        /// <returns></returns>
        public static ExcelMonitor NewExcelRangeAndActiveCellMonitor()
        {
            return new ExcelRangeAndActiveCellMonitor(Globals.ExcelApplication);
        }

        /// <summary>
        /// Create new ExcelMonitor.
        /// </summary>
        /// <param name="selChangeDelay"></param>
        /// <returns></returns>
        public static ExcelMonitor NewExcelMonitor(int selChangeDelay)
        {
            return new ExcelMonitor(Globals.ExcelApplication, selChangeDelay);
        }

        /// <summary>
        /// Create new ExcelMonitor(ExcelRangeMonitor).
        /// </summary>
        /// <param name="selChangeDelay"></param>
        /// <returns></returns>
        public static ExcelMonitor NewExcelRangeMonitor(int selChangeDelay)
        {
            return new ExcelRangeMonitor(Globals.ExcelApplication, selChangeDelay);
        }

        /// <summary>
        /// Create new ExcelMonitor(ExcelRangeAndActiveCellMonitor).
        /// </summary>
        /// <param name="selChangeDelay"></param>
        /// <returns></returns>
        public static ExcelMonitor NewExcelRangeAndActiveCellMonitor(int selChangeDelay)
        {
            return new ExcelRangeAndActiveCellMonitor(Globals.ExcelApplication, selChangeDelay);
        }

        /// <summary>
        /// Create new ExcelHighlighter.
        /// </summary>
        /// <returns></returns>
        public static ExcelHighlighter NewExcelHighlighter()
        {
            return new ExcelHighlighter();
        }

        /// <summary>
        /// Create new ExcelOutputSelector.
        /// </summary>
        /// <returns></returns>
        public static ExcelOutputSelector NewExcelOutputSelector()
        {
            return new ExcelOutputSelector(ExcelAppRef);
        }

        /// <summary>
        /// Create new ExcelNoPreviewer.
        /// </summary>
        /// <returns></returns>
        public static IExcelPreviewer NewExcelNoPreviewer()
        {
            return new ExcelNoPreviewer();
        }

        /// <summary>
        /// Create new ExcelDisableEvents.
        /// </summary>
        /// <returns></returns>
        public static ExcelDisableEvents NewExcelDisableEvents()
        {
            return new ExcelDisableEvents(ExcelAppRef);
        }

        /// <summary>
        /// Create new ExcelWindowWrapper.
        /// </summary>
        /// <returns></returns>
        public static WindowWrapper NewExcelWindowWrapper()
        {
            return new WindowWrapper(AppHandle);
        }

        /// <summary>
        /// Create new ExcelSelectionInfo.
        /// </summary>
        /// <returns></returns>
        public static OfficeSelectionInfoBase NewExcelSelectionInfoBase()
        {
            return ExcelSelectionInfoFactory.NewExcelSelectionInfo(Globals.ExcelApplication);
        }

        /// <summary>
        /// Create new ExcelSelectionInfo.
        /// </summary>
        /// <returns></returns>
        public static OfficeSelectionInfoBase NewExcelSelectionInfoRange()
        {
            return ExcelSelectionInfoFactory.NewExcelSelectionInfoRange(Globals.ExcelApplication);
        }

        /// <summary>
        /// Create new OutlookMonitor.
        /// </summary>
        /// <returns></returns>
        public static OutlookMonitor NewOutlookMonitor()
        {
            return new OutlookMonitor(Globals.OutlookApplication);
        }

        /// <summary>
        /// Create new PowerPointMonitor.
        /// </summary>
        /// <returns></returns>
        public static PowerPointMonitor NewPowerPointMonitor()
        {
            return new PowerPointMonitor(Globals.PowerPointApplication);
        }

        /// <summary>
        /// Create new PowerPointActiveObjectMonitor.
        /// </summary>
        /// <returns></returns>
        public static PowerPointActiveObjectMonitor NewPowerPointActiveObjectMonitor()
        {
            // Each call builds a fresh PowerPointMonitor instead of sharing one.
            return new PowerPointActiveObjectMonitor(NewPowerPointMonitor(), Globals.CoiDirector);
        }

        /// <summary>
        /// Create new WordMonitor.
        /// </summary>
        /// <returns></returns>
        public static WordMonitor NewWordMonitorr()
        {
            return new WordMonitor(Globals.WordApplication);
        }

        /// <summary>
        /// Create new WordActiveObjectMonitor.
        /// </summary>
        /// <returns></returns>
        public static WordActiveObjectMonitor NewWordActiveObjectMonitor()
        {
            // Each call builds a fresh WordMonitor instead of sharing one.
            return new WordActiveObjectMonitor(NewWordMonitorr(), Globals.CoiDirector);
        }

        /// <summary>
        /// Check if the application reference is available.
        /// </summary>
        public static bool IsAppAvailable
        {
            get { return AppRef != null; }
        }

        /// <summary>
        /// Get handle to the open applicaiton.
        /// </summary>
        public static IntPtr AppHandle
        {
            // Reads Globals.OfficeApplication, while AppRef reads Globals.OfficeApp. These are
            // separate globals.
            get { return Globals.OfficeApplication.Hwnd; }
        }

        /// <summary>
        /// Get reference to the open applicaiton.
        /// </summary>
        private static object AppRef
        {
            get
            {
                return Globals.OfficeApp;
            }
        }

        /// <summary>
        /// Get reference to the open applicaiton.
        /// </summary>
        private static object VerifyAppRef()
        {
            var appRef = AppRef;
            if (appRef == null) throw new NullReferenceException("No application reference exists. Did you call .IsAppAvailable before requesting this AppDependentObject?");
            return appRef;
        }

        /// <summary>
        /// Get application reference.
        /// </summary>
        private static Microsoft.Office.Interop.Excel.Application ExcelAppRef
        {
            get
            {
                var app = VerifyAppRef() as Microsoft.Office.Interop.Excel.Application;
                if (app == null) throw new InvalidCastException("Application reference type is not Application");
                return app;
            }
        }

        /// <summary>
        /// Set focus on the application.
        /// </summary>
        public static void SetFocusOnOffice()
        {
            // Win32 SetFocus only works for a window attached to the calling thread's message
            // queue.
            WinApi.SetFocus(AppHandle);
        }

        /// <summary>
        /// Determine if Office app has focus.
        /// </summary>
        /// <returns></returns>
        public static bool OfficeHasFocus()
        {
            // True only when the main application window itself is the foreground window. A dialog
            // or another top-level window in front gives false.
            return AppHandle == WinApi.GetForegroundWindow();
        }
    }
}
