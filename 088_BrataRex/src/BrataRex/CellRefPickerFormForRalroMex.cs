using System;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.CellRefPicker;
using BelreVo.Utilities.Office.Excel;
using EvtaTra.Utilities;
using Logger = EvtaTra.Utilities.Logger;

namespace BrataRex
{
    /// <summary>
    /// A cell picker that follows Excel's active window in single document interface mode and, by
    /// default, accepts only the workbook active when it opened.
    /// </summary>
    public class CellRefPickerFormForRalroMex : CellRefPickerForm
    {
        private readonly EventBasedCellRefMonitor _cellRefMonitor;

        /// <summary>
        /// Name of the workbook that is active when form is created.
        /// </summary>
        /// <remarks>
        /// In a lot of case, we only want to allow user to pick cell from the same workbook.
        /// It will reject any selection from different workbook other than the one active when
        /// form is created.
        /// </remarks>
        private readonly string _workbookActiveWhenFormCreated;
        
        /// <summary>
        /// The Excel application the cells are picked from.
        /// </summary>
        private readonly BelreVo.Utilities.Office.Excel.ExcelApplication _excelApplication;

        /// <summary>
        /// Whether a selection from a workbook other than the one active when form is created is allowed.
        /// </summary>
        private bool _canSelectFromWorkbookOtherThanActiveWorkbook;

        public CellRefPickerFormForRalroMex(bool useRangeSelection, BelreVo.Utilities.Office.Excel.ExcelApplication excelApplication, bool canSelectFromWorkbookOtherThanActiveWorkbook = false) : base(useRangeSelection, excelApplication)
        {
            // Owning the form by the Excel window keeps the picker above that window while the
            // user selects cells.
            this.SetOwner(excelApplication.Hwnd);

            _excelApplication = excelApplication;

            _canSelectFromWorkbookOtherThanActiveWorkbook = canSelectFromWorkbookOtherThanActiveWorkbook;

            // An empty or null name turns off the same-workbook check in OkButton_Click.
            _workbookActiveWhenFormCreated = excelApplication.ActiveWorkbookName;

            // In single document interface mode each workbook has its own top-level window, so the
            // owner must follow window changes; with one window the owner set above is enough.
            if (excelApplication.IsSingleDocumentInterface)
            {
                // When the base monitor is not event based, no window-change handling is attached
                // and the owner stays the first Excel window.
                _cellRefMonitor = CellRefMonitor as EventBasedCellRefMonitor;

                if (_cellRefMonitor != null)
                {
                    _cellRefMonitor.ExcelWindowChanged += OnExcelActiveWindowChanged;
                }
            }
        }

        protected override void CellRefPickerForm_FormClosed(object sender, System.Windows.Forms.FormClosedEventArgs e)
        {
            try
            {
                // Unsubscribing after the base handler still runs only if the base handler does
                // not throw.
                base.CellRefPickerForm_FormClosed(sender, e);

                if (_cellRefMonitor != null)
                {
                    _cellRefMonitor.ExcelWindowChanged -= OnExcelActiveWindowChanged;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void OnExcelActiveWindowChanged(object sender, EventBasedCellRefMonitor.WindowChangedArgs e)
        {
            try
            {
                // The form is hidden around the owner change so it does not appear over the old
                // window while being reassigned.
                Visible = false;

                ReparentTo(e.WindowCaption);

                Visible = true;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        private void ReparentTo(string captionOfTargetWindow)
        {
            try
            {
                // The target window is looked up by caption, so two windows with the same caption
                // resolve to whichever GetWindow returns.
                var excelWindow = _cellRefMonitor.ExcelApplication.GetWindow(captionOfTargetWindow);

                if (excelWindow == IntPtr.Zero)
                {
                    throw new ApplicationException("Could not find window with caption: " + captionOfTargetWindow);
                }

                this.SetOwner(excelWindow);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
                try
                {
                    // Falling back to no owner leaves the form free-standing rather than owned by
                    // a window that is no longer active.
                    this.SetOwner(IntPtr.Zero);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Overrides the default OK button handler to reject selections from other workbooks.
        /// </summary>
        /// <param name="sender">Control that raised the event</param>
        /// <param name="e">Event arguments</param>
        protected override void OkButton_Click(object sender, EventArgs e)
        {
            try
            {
                // Do not allow cell ref selection from a different workbook.
                if (!_canSelectFromWorkbookOtherThanActiveWorkbook &&
                    !string.IsNullOrEmpty(_workbookActiveWhenFormCreated) && !_workbookActiveWhenFormCreated.Equals(_excelApplication.ActiveWorkbookName))
                {
                    // Returning here keeps the form open, so the user can pick again in the
                    // original workbook.
                    string msg = string.Format("Invalid selection. Please make a selection from {0}.", _workbookActiveWhenFormCreated);
                    
                    CustomDialog.ShowDialog("Contoso", msg);
                    return;
                }
            }
            catch (Exception ex)
            {
                // If the check itself throws, the error is logged and the selection is accepted by
                // falling through to the base handler.
                Logger.LogError(ex);
            }

            try
            {
                // if we are here, we have cell input from an acceptable workbook. Now, complete the input process.
                base.OkButton_Click(sender, e);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }
    }
}
