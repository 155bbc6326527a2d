/*
 * Shows a small tool window where the user picks an Excel cell or range reference while moving
 * around the sheet. The constructor records Excel's current selection as the starting selection
 * and subscribes to the monitor's SelectionChanged event. It also wraps the text box in a
 * CellRefPickerListener, so Excel selection changes rewrite the text box through UpdateSelection.
 * OK stores the text, prefixed with '=', in SelectedCellAddress and closes, while Escape or the
 * close button leaves Canceled true. The OK, Closing and FormClosed paths all call
 * CleanUpResources, which runs once to unhook the monitor, dispose the listener and restore the
 * starting selection.
 */
using System;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.CellRefPicker
{
	public partial class CellRefPickerForm : System.Windows.Forms.Form
	{
        protected readonly CellRefMonitor CellRefMonitor;
        protected ExcelApplication ExcelApplication;
        private readonly bool _useRangeSelection;
        private readonly CellRefPickerListener _cellRefListener;
        private bool _operationCompleted;
        protected bool AreResourcesCleanedUp;

        public CellRefPickerForm(bool useRangeSelection, ExcelApplication excelApplication)
            : this(useRangeSelection, excelApplication, new EventBasedCellRefMonitor(excelApplication))
        {
        }

        public CellRefPickerForm(bool useRangeSelection, ExcelApplication excelApplication, CellRefMonitor cellRefMonitor)
        {
            InitializeComponent();

            // The designer size becomes the minimum, and only the width may grow, up to 1.6 times:
            // a width of 320 allows 512 while the height stays fixed.
            MinimumSize = Size;
            MaximumSize = new System.Drawing.Size((int)(Size.Width * 1.6), Size.Height);
            _useRangeSelection = useRangeSelection;
            ExcelApplication = excelApplication;
            CellRefMonitor = cellRefMonitor;
            // This is captured before anything is subscribed or selected, so it is the selection
            // that SelectStartingCellOrRange restores later; a null result leaves the text box
            // empty.
            StartingSelection = ExcelSelectionInfoFactory.NewExcelSelectionInfoCellsOnly(
                excelApplication, _useRangeSelection);
            ConnectToExcel();
            CellRefTextBox.Text = StartingSelection == null ? "" : StartingSelection.Identifier;
            // Reading Handle creates the text box window if needed, and the listener hooks that
            // window so it sees key presses first.
            _cellRefListener = new CellRefPickerListener(CellRefTextBox.Handle, ExcelApplication);

            // The Closing handler makes Escape and the close button run cleanup too, not just OK.
            Closing += OnClosing;
        }

        public virtual void Initialize(string currCellRefAddress)
        {
            SelectCell(currCellRefAddress);
        }

        public void SetTitle(string title) { Text = title; }
        /// <summary>
        /// An empty address does nothing and one leading '=' is dropped, so '=Sheet1!$A$1' becomes
        /// 'Sheet1!$A$1'; a failure to select is logged, not thrown.
        /// </summary>
        protected void SelectCell(string cellAddress)
        {
            // address might contain '=' at beginning so remove it if it exists
            if (cellAddress.Length > 0)
            {
                if (cellAddress[0] == '=')
                {
                    cellAddress = cellAddress.Remove(0, 1);
                }

                try
                {
                    ExcelApplication.SelectRangeByAddress(cellAddress);
                }
                catch (Exception ex)
                {
                    OfficeLogger.Error(ex);
                }
            }
        }

        private void ConnectToExcel()
        {
            try
            {
                CellRefMonitor.SelectionChanged += OnExcelSelectionChanged;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns an empty string when the selection is not a Range, such as a selected shape, or
        /// when reading it throws.
        /// </summary>
        public string SelectionFullAddress(bool rowAnchor, bool columnAnchor)
        {
            try
            {
                var range = ExcelApplication.Selection as Range;
                if (range == null)
                {
                    return "";
                }
                return range.SafeGetFullAddress(rowAnchor, columnAnchor);
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Updates reference text box with the current text box with the selected
        /// reference in Excel.
        /// This can be overridden in derived forms to change the reference that
        /// is put in the text box.
        /// </summary>
        protected virtual void UpdateSelection()
        {
            // This is true only when a derived form opts in and the whole sheet is selected; such
            // a form then shows the active cell instead of the sheet-wide range.
            var excelHasOnlyCellActive = ShouldReturnActiveCellWhenAllCellsAreSelected
                                       && ExcelApplication.IsSelectedAllCells;

            if (_useRangeSelection && !excelHasOnlyCellActive)
            {
                CellRefTextBox.Text = SelectionFullAddress(RowAnchor, ColumnAnchor);
            }
            else
            {
                // derived special case for Sheet output starting references... cell only
                CellRefTextBox.Text = ExcelApplication.ActiveCellFullAddress(RowAnchor, ColumnAnchor);
            }
        }
        protected System.Windows.Forms.TextBox TextBox { get { return CellRefTextBox; } }
        /// <summary>
        /// Focus and caret move to the end of the new text, and clearing HandleLeftRightKeys sends
        /// Left and Right to Excel again until the user clicks the text box.
        /// </summary>
        private void OnExcelSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                UpdateSelection();
                CellRefTextBox.Focus();
                CellRefTextBox.Select(CellRefTextBox.Text.Length, 0);
                _cellRefListener.HandleLeftRightKeys = false;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
        public string SelectedCellAddress { get; set; }
        public bool RowAnchor { get; set; }
        public bool ColumnAnchor { get; set; }
        private OfficeSelectionInfoBase StartingSelection { get; set; }

	    public bool Canceled { get { return !_operationCompleted; } }
		protected virtual void OkButton_Click(object sender, EventArgs e)
		{
		    try
		    {
                // This runs before the flag is set, so an exception here leaves Canceled true and
                // the form open, with the error only logged.
                OnOperationCompleted();
		        _operationCompleted = true;
		        CleanUpResources();
                Close();
            }
			catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
		}

        private void OnClosing(object sender, System.ComponentModel.CancelEventArgs cancelEventArgs)
        {
            CleanUpResources();
        }

		/// <summary>
		/// Text 'Sheet1!B2' yields '=Sheet1!B2', and an empty box yields '='. Excel's starting
		/// selection is then restored.
		/// </summary>
		protected virtual void OnOperationCompleted() 
        {
            SelectedCellAddress = "=" + CellRefTextBox.Text;
            SelectStartingCellOrRange();
        }

        protected virtual void CellRefPickerForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            try
            {
                if (!AreResourcesCleanedUp)
                {
                    CleanUpResources();
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
        protected virtual bool ShouldReturnActiveCellWhenAllCellsAreSelected { get { return false; } }
        protected virtual void OnCellRefPickerCleanedUp()
        {
        }
        /// <summary>
        /// The early return skips both the flag and the hook, so each runs once. The flag is set
        /// even when a step fails, so a failed cleanup is not retried.
        /// </summary>
        protected void CleanUpResources()
        {
            try
            {
                if (AreResourcesCleanedUp)
                {
                    return;
                }
                ReleaseExcelMonitor();
                DisposeCellRefListener();
                GC.Collect();
                // This runs after the monitor is unhooked, so restoring Excel's selection does not
                // rewrite the text box.
                SelectStartingCellOrRange();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
            AreResourcesCleanedUp = true;
            OnCellRefPickerCleanedUp();
        }

        private void DisposeCellRefListener()
        {
            try
            {
                if (_cellRefListener != null)
                {
                    _cellRefListener.Dispose();
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void ReleaseExcelMonitor()
        {
            try
            {
                CellRefMonitor.SelectionChanged -= OnExcelSelectionChanged;
                CellRefMonitor.Dispose();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        private void ActivateRange(OfficeSelectionInfoBase range)
        {
            var identifier = range.Identifier;
            if (!string.IsNullOrEmpty(identifier) && identifier.StartsWith("="))
            {
                identifier = identifier.Remove(0, 1);
            }
            ExcelApplication.SelectRangeByAddress(identifier);
        }

        /// <summary>
        /// Only a cell or range starting selection is restored. Any other kind, or none, leaves
        /// Excel's selection as it is, and failures are logged at debug level.
        /// </summary>
        protected virtual void SelectStartingCellOrRange()
        {
            try
            {
                if (StartingSelection is ExcelSelectionInfoCell ||
                    StartingSelection is ExcelSelectionInfoRange)
                {
                    ActivateRange(StartingSelection);
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Debug("Error reverting selection back to original selection: " + ex);
            }
        }

        /// <summary>
        /// Escape closes without OK, so Canceled stays true. F4 is marked handled whether or not
        /// Alt is held, but only plain F4 toggles anchoring.
        /// </summary>
        private void CellRefTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                switch (e.KeyCode)
                {
                    case Keys.Escape:
                        Close();
                        e.Handled = true;
                        break;
                    case Keys.F4:
                        if (!e.Alt)
                        {
                            ToggleAnchoring();
                        }
                        e.Handled = true;
                        break;
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// After a click, Left and Right stay in the text box and move the caret instead of moving
        /// Excel's selection.
        /// </summary>
        private void CellRefTextBox_MouseClick(object sender, MouseEventArgs e)
        {
            try
            {
                _cellRefListener.HandleLeftRightKeys = true;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Cycles none, then both, then row only, then column only, then none again. It rewrites
        /// the text from the active cell, not the full selection, with the caret at the end.
        /// </summary>
        private void ToggleAnchoring()
        {
            if (!RowAnchor && !ColumnAnchor)
            {
                RowAnchor = true;
                ColumnAnchor = true;
            }
            else if (RowAnchor && ColumnAnchor)
            {
                RowAnchor = true;
                ColumnAnchor = false;
            }
            else if (RowAnchor && !ColumnAnchor)
            {
                RowAnchor = false;
                ColumnAnchor = true;
            }
            else
            {
                RowAnchor = false;
                ColumnAnchor = false;
            }

            CellRefTextBox.Text = ExcelApplication.ActiveCellFullAddress(RowAnchor, ColumnAnchor);
            CellRefTextBox.Select(CellRefTextBox.Text.Length, 0);
        }
    }
}
