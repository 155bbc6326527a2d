/*
 * Adds the monitor's five Excel event handlers to the application object from
 * ExcelApplication.GetApp and keeps that object, so that Dispose can remove the same handlers from
 * it. When GetApp returns null, nothing is hooked and Dispose skips the unhooking.
 */
using System;
using Microsoft.Office.Interop.Excel;
namespace BelreVo.Utilities.Office.CellRefPicker
{
    /// <summary>
    /// Hooks the monitor's handlers to Excel's application events, and unhooks them on Dispose.
    /// </summary>
    public partial class EventBasedCellRefMonitor
    {
        /// <summary>
        /// Kept so the handlers are removed from the same object they were added to.
        /// </summary>
        private Application _hookedApplication;

        protected sealed override void InitializeExcelEventListeners()
        {
            _hookedApplication = ExcelApplication.GetApp();
            if (_hookedApplication == null)
                return;

            _hookedApplication.WindowActivate += OnWindowActivate;
            _hookedApplication.WorkbookNewSheet += OnWorkbookNewSheet;
            _hookedApplication.SheetSelectionChange += OnSelectionChange;
            _hookedApplication.SheetActivate += OnSheetActivate;
            _hookedApplication.WorkbookActivate += OnWorkbookActivate;
        }

        public override void Dispose()
        {
            // Repeat calls return at once, so Dispose can be called more than once.
            if (IsDisposed)
                return;

            try
            {
                if (_hookedApplication != null)
                {
                    _hookedApplication.WindowActivate -= OnWindowActivate;
                    _hookedApplication.WorkbookNewSheet -= OnWorkbookNewSheet;
                    _hookedApplication.SheetSelectionChange -= OnSelectionChange;
                    _hookedApplication.SheetActivate -= OnSheetActivate;
                    _hookedApplication.WorkbookActivate -= OnWorkbookActivate;
                    _hookedApplication = null;
                }
                // Runs after the unhooking. An exception from either step is logged here, not
                // thrown.
                base.Dispose();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            // Set even when unhooking or base.Dispose threw, so a failed Dispose is not tried
            // again.
            IsDisposed = true;
        }
    }
}
