/*
 * Picker form for the autocomplete flow: the default cell-reference picker, built with a true
 * flag, returning the active cell when all cells are selected.
 */
using BelreVo.Interop.Browser;
using BelreVo.Utilities.Office.CellRefPicker;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.BralaFen.CoiHook
{
    internal class AutocompleteCellRefPicker : DefaultCellRefPickerForm
    {
        public AutocompleteCellRefPicker(ExcelApplication excel) : base(excel, true)
        {
        }

        protected override bool ShouldReturnActiveCellWhenAllCellsAreSelected => true;
    }
}
