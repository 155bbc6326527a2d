/*
 * Monitor driven by Excel events. Handlers for window activation, workbook activation, new sheets,
 * sheet activation and selection changes each raise the base SelectionChanged with a fresh
 * snapshot. Window activation first raises ExcelWindowChanged with the window caption. Every
 * handler catches and logs its own exceptions, so none of them throws out to its caller.
 */
using System;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
namespace BelreVo.Utilities.Office.CellRefPicker
{
    public partial class EventBasedCellRefMonitor : CellRefMonitor
    {
        /// <summary>
        /// Carries only the caption of the window that was activated.
        /// </summary>
        public class WindowChangedArgs : EventArgs
        {
            public readonly string WindowCaption;

            public WindowChangedArgs(string caption)
            {
                WindowCaption = caption;
            }
        }

        public bool IsDisposed;

        public event EventHandler<WindowChangedArgs> ExcelWindowChanged;

        public EventBasedCellRefMonitor(ExcelApplication excelApp)
            : base(excelApp)
        {
            // Runs after the base constructor, so ExcelApplication is already set and non-null.
            InitializeExcelEventListeners();
        }
        private void OnWindowActivate(Workbook wb, Window wn)
        {
            try
            {
                // The window-change event is raised before the selection event, so subscribers
                // learn about the new window first.
                NotifyWindowChanged(wn.Caption);
                OnSelectionChanged();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Has its own try/catch, so an exception from a window-change subscriber is logged here
        /// and OnWindowActivate still goes on to raise SelectionChanged.
        /// </summary>
        private void NotifyWindowChanged(string caption)
        {
            try
            {
                if (ExcelWindowChanged != null)
                    ExcelWindowChanged(this, new WindowChangedArgs(caption));
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void OnWorkbookNewSheet(Workbook wb, object sh)
        {
            try
            {
                OnSelectionChanged();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// The sheet and target range are ignored; the snapshot is read back from the application
        /// instead.
        /// </summary>
        private void OnSelectionChange(object sh, Range target)
        {
            try
            {
                OnSelectionChanged();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void OnSheetActivate(object sh)
        {
            try
            {
                OnSelectionChanged();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void OnWorkbookActivate(Workbook wb)
        {
            try
            {
                OnSelectionChanged();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
    }
}
