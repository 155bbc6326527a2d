/*
 * Describes a selected Excel range by its address and also keeps a snapshot of the active cell's
 * address, formula and contents. The snapshot is taken once, at construction, from an
 * ExcelSelectionInfoCell. Two range selections count as the same when their address strings match.
 */
using BelreVo.Utilities.Office.Excel;
using MSExcel = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.Excel
{
    public class ExcelSelectionInfoRange : ExcelSelectionInfoBase, IActiveCellInfo
    {
        private readonly MSExcel.Range _selectedRange;
        private readonly string _rangeAddress;
        private readonly ExcelApplication _excelApplication;
        /// <summary>
        /// Explicit implementations, so these values are visible only through IActiveCellInfo.
        /// </summary>
        string IActiveCellInfo.Address => _activeCellAddress;

        string IActiveCellInfo.Formula => _activeCellFormula;

        string IActiveCellInfo.CellContents => _activeCellContents;

        private readonly string _activeCellAddress;
        private readonly string _activeCellFormula;
        private readonly string _activeCellContents;

        /// <summary>
        /// The catch logs any exception, so a failure partway leaves the later fields null.
        /// </summary>
        internal ExcelSelectionInfoRange(ExcelApplication excelApplication, MSExcel.Range selectedRange)
        {
            try
            {
                _selectedRange = selectedRange;
                _rangeAddress = selectedRange.SafeGetAddress(true);
                _excelApplication = excelApplication;
                IActiveCellInfo activeCellInfo = new ExcelSelectionInfoCell(excelApplication);
                _activeCellAddress = activeCellInfo.Address;
                _activeCellFormula = activeCellInfo.Formula;
                _activeCellContents = activeCellInfo.CellContents;
            }
            catch (System.Exception x)
            {
                OfficeLogger.Error(x);
            }
        }

        public override OfficeSelectionType Type => OfficeSelectionType.Range;

        public override object SelectedObject => _selectedRange;

        public override string Identifier => _rangeAddress;

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            // Any other selection type is never the same. For ranges only the addresses captured
            // at construction are compared, not the live Range objects.
            if (compareObject.Type != OfficeSelectionType.Range) return false;
            return Identifier == compareObject.Identifier;
        }

        public void Select()
        {
            _excelApplication.SelectRange(_selectedRange);
        }
    }
}
