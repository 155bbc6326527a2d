/*
 * Two kinds of Excel selection, the active cell and a chart, each give a selection type, the
 * selected object and a string identifier. IsSameAs uses the type and identifier to tell whether a
 * newer selection is the same as an older one. A cell reads its address, formula and value once,
 * in its constructor, so later reads return that snapshot and not the live sheet. A chart reads
 * its name again on every Identifier call.
 */
using MSExcel = Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// The active cell of the selection: its address, formula and displayed contents, read when
    /// the object is made.
    /// </summary>
    public class ExcelSelectionInfoCell : ExcelSelectionInfoBase, IActiveCellInfo
    {
        private readonly MSExcel.Range _activeCell;
        private readonly string _address;
        private readonly string _formula;
        private readonly string _contents;

        internal ExcelSelectionInfoCell(ExcelApplication excelApplication)
        {
            try
            {
                // If the application is null or gives no active cell, all three strings stay null.
                // Identifier is then null, and two such cells compare equal.
                _activeCell = excelApplication?.ActiveCell;
                if (_activeCell != null)
                {
                    _address = _activeCell.SafeGetAddress(true);
                    _formula = _activeCell.SafeGetFormula();
                    _contents = _activeCell.SafeGetValue();
                }
            }
            catch (System.Exception x)
            {
                // The exception is logged and not rethrown, so construction always succeeds. A
                // read that fails part-way keeps the values already read: if the formula read
                // throws, the address stays set while the formula and contents stay null.
                OfficeLogger.Error(x);
            }
        }

        /// <summary>
        /// These explicit implementations can be reached only through an IActiveCellInfo reference,
        /// which is how ExcelMonitor reads the formula and contents.
        /// </summary>
        string IActiveCellInfo.Address => _address;

        string IActiveCellInfo.Formula => _formula;

        string IActiveCellInfo.CellContents => _contents;

        public override OfficeSelectionType Type => OfficeSelectionType.Cell;

        public override object SelectedObject => _activeCell;

        public override string Identifier => _address;

        /// <summary>
        /// A cell matches only another cell, and only one with the same address string. A change of
        /// value in the same cell therefore still counts as the same selection.
        /// </summary>
        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            if (compareObject.Type != OfficeSelectionType.Cell) return false;
            return Identifier == compareObject.Identifier;
        }
    }

    /// <summary>
    /// A chart that is the active object of the selection.
    /// </summary>
    public class ExcelSelectionInfoChart : ExcelSelectionInfoBase
    {
        private readonly MSExcel.Chart _chart;

        internal ExcelSelectionInfoChart(MSExcel.Chart chart)
        {
            _chart = chart;
        }

        public override OfficeSelectionType Type => OfficeSelectionType.Chart;

        public override object SelectedObject => _chart;

        public override string Identifier
        {
            get
            {
                try
                {
                    // A null chart or a null name gives an empty string. Any two charts without
                    // names therefore compare equal.
                    return _chart?.Name ?? string.Empty;
                }
                catch (System.Exception x)
                {
                    OfficeLogger.Error(x);
                    return string.Empty;
                }
            }
        }

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            if (compareObject.Type != OfficeSelectionType.Chart) return false;
            return Identifier == compareObject.Identifier;
        }
    }
}
