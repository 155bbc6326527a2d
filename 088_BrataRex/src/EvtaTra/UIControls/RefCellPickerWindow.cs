using BelreVo.Utilities.Office.Excel;

namespace EvtaTra.UIControls
{
    /// <summary>
    /// A dialog holding cell pickers (CellRefPicker): each picker asks its window for the Excel
    /// application the cells are picked from and read in.
    /// </summary>
    public class RefCellPickerWindow : DMModalWindow
    {
        /// <summary>Each window gives its Excel; one that gives none has pickers that pick nothing.</summary>
        public virtual ExcelApplication CreateExcelAppAbstraction() => null;
    }
}
