/*
 * A topmost picker form with no control box that copies the current Excel cell selection into its
 * text box, either as an address or as the cell content. It also records whether the selection
 * passes an optional caller check. When the base form reports completion, a valid selection is
 * copied to SelectionResult and the form closes. An invalid one hides the form, shows the
 * configured message and shows the form again. Failures in either step are logged as warnings and
 * not thrown.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
namespace BelreVo.Utilities.Office.CellRefPicker
{
    public class DefaultCellRefPickerForm : CellRefPickerForm
    {
        private readonly bool _getAddress;
        private readonly CheckValidSelection _checkValidSelection;
        private const string RefPickerErrMsg = "Error picking cell reference";
        private readonly string _invalidSelectionMsg;
        private bool _validSelection = true;

        /// <summary>
        /// Caller-supplied test of the picked range; returning false makes completion show the
        /// invalid-selection message instead of closing.
        /// </summary>
        public delegate bool CheckValidSelection(Range selectedRange);

        public DefaultCellRefPickerForm(ExcelApplication excel, bool getAddress,
            CheckValidSelection checkValidSelection = null, string invalidSelectionMsg = "Invalid selection.")
            : base(true, excel)
        {
            _getAddress = getAddress;
            _checkValidSelection = checkValidSelection;
            _invalidSelectionMsg = invalidSelectionMsg;
            ControlBox = false;
            TopMost = true;
            // Fills the text box from the selection that exists when the form is built, before any
            // change has been reported.
            UpdateSelectionImpl();
        }

        public string SelectionResult { get; set; }

        protected override void UpdateSelection()
        {
            UpdateSelectionImpl();
        }

        // This extended method allows us to call the internal UpdateSelection method before the form is fully instantiated
        private void UpdateSelectionImpl()
        {
            try
            {
                var range = ExcelSelectionInfoFactory.NewExcelSelectionInfoCellsOnly(ExcelApplication, true)
                    .SelectedObject as Range;
                // A selection that is not a Range (null after the cast) is invalid; with no check
                // supplied, any Range is valid.
                _validSelection = range != null && (_checkValidSelection == null || _checkValidSelection(range));
                // If this throws, the text box keeps its old text while _validSelection has
                // already been updated, and the failure is only logged.
                TextBox.Text = _getAddress ? range.SafeGetAddress(true) : range.GetContentAsString();
            }
            catch (Exception ex)
            {
                OfficeLogger.Warn(RefPickerErrMsg, ex);
            }
        }

        protected override void OnOperationCompleted()
        {
            try
            {
                if (!_validSelection)
                {
                    // Because the form is topmost, it is hidden while the message is up and shown
                    // again afterwards, so the user can pick again.
                    Hide();
                    CustomDialog.ShowMessage(_invalidSelectionMsg);
                    Show();
                }
                else
                {
                    // SelectionResult is assigned here only, and only for a valid selection.
                    SelectionResult = TextBox.Text;
                    Close();
                }
            }
            catch (Exception ex)
            {
                OfficeLogger.Warn(RefPickerErrMsg, ex);
            }
        }
    }
}
