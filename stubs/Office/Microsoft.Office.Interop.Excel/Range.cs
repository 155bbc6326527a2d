// Stands in for Office (Excel): a range of cells, and the class behind it. The interface's first part is
// the copy in 033_BelreVoCOIWidgetsCoiHook (Rows, Count, Columns); this part adds what the callers use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public partial interface Range
    {
        Application Application { get; }
        Worksheet Worksheet { get; }

        /// <summary>The hyperlinks of the range's cells.</summary>
        Hyperlinks Hyperlinks { get; }
        dynamic Parent { get; }
        int Row { get; }
        int Column { get; }

        /// <summary>One cell's value, or a 1-based object[,] of a larger range; dates as DateTime.</summary>
        dynamic Value { get; set; }

        /// <summary>As Value, with dates as their serial numbers.</summary>
        dynamic Value2 { get; set; }

        dynamic Formula { get; set; }
        dynamic NumberFormat { get; set; }
        AddressIndexer Address { get; }
        string get_Address([Optional] object RowAbsolute, [Optional] object ColumnAbsolute, XlReferenceStyle ReferenceStyle = XlReferenceStyle.xlA1, object External = null, object RelativeTo = null);
        OffsetIndexer Offset { get; }
        Range get_Offset([Optional] object RowOffset, [Optional] object ColumnOffset);
        ResizeIndexer Resize { get; }
        Range get_Resize([Optional] object RowSize, [Optional] object ColumnSize);
        Range Cells { get; }
        RangeIndexer Range { get; }

        /// <summary>Cells[row, column] counted from this range's top-left cell; one index counts across the rows.</summary>
        [IndexerName("_Default")]
        dynamic this[object RowIndex, [Optional] object ColumnIndex] { get; set; }
        ItemIndexer Item { get; }
        dynamic get_Item(object RowIndex, [Optional] object ColumnIndex);

        object Select();
        object Activate();

        Font Font { get; }
        Interior Interior { get; }
        Borders Borders { get; }

        /// <summary>Characters[Start, Length] of the cell's text.</summary>
        CharactersIndexer Characters { get; }

        /// <summary>The cell's value as shown.</summary>
        dynamic Text { get; }

        /// <summary>The text-marking prefix of the cell; the stand-in stores none.</summary>
        dynamic PrefixCharacter { get; }

        dynamic WrapText { get; set; }
        dynamic ShrinkToFit { get; set; }
        dynamic Orientation { get; set; }
        dynamic IndentLevel { get; set; }
        dynamic HorizontalAlignment { get; set; }
        dynamic VerticalAlignment { get; set; }

        Range EntireRow { get; }
        Range EntireColumn { get; }
        Areas Areas { get; }

        /// <summary>True when every cell holds a formula, false when none does, null when some do.</summary>
        dynamic HasFormula { get; }

        /// <summary>The formulas with their references in R1C1 form, relative to each cell.</summary>
        dynamic FormulaR1C1 { get; set; }

        /// <summary>The stand-in keeps no array formulas: a formula set here goes to every cell.</summary>
        dynamic FormulaArray { get; set; }

        dynamic HasArray { get; }

        /// <summary>The array a cell belongs to; with no array formulas in the stand-in, this throws as Excel does.</summary>
        Range CurrentArray { get; }

        /// <summary>The cells that this range's formulas refer to on its sheet.</summary>
        dynamic Precedents { get; }

        /// <summary>The first cell after After (or the range's first) whose formula or value holds What; null if none.</summary>
        Range Find(object what, [Optional] object after, [Optional] object lookIn, [Optional] object lookAt, [Optional] object searchOrder, [Optional] object searchDirection, [Optional] object matchCase, [Optional] object matchByte, [Optional] object searchFormat);

        /// <summary>Replaces What with Replacement in every cell's formula text.</summary>
        bool Replace(object What, object Replacement, [Optional] object LookAt, [Optional] object SearchOrder, [Optional] object MatchCase,
                     [Optional] object MatchByte, [Optional] object SearchFormat, [Optional] object ReplaceFormat);

        /// <summary>The cells of a type (constants, formulas, blanks, with validation, last cell); none found throws, as in Excel.</summary>
        Range SpecialCells(XlCellType Type, [Optional] object Value);

        /// <summary>The width of the cells' columns, in characters; null when they differ.</summary>
        dynamic ColumnWidth { get; set; }

        /// <summary>The stand-in merges no cells: false, and a cell is its own merge area.</summary>
        dynamic MergeCells { get; set; }
        Range MergeArea { get; }

        /// <summary>Merges the cells; the stand-in merges none and refuses, as MergeCells does.</summary>
        void Merge([Optional] object Across);

        /// <summary>The range's conditional formats (the stand-in keeps none).</summary>
        FormatConditions FormatConditions { get; }

        /// <summary>Empties the cells' values and formulas; their formats stay.</summary>
        object ClearContents();

        /// <summary>Marks the cells for recalculation (WorksheetFunctions), at once in automatic calculation.</summary>
        void Dirty();

        /// <summary>Calculates the cells that call a registered worksheet function (WorksheetFunctions).</summary>
        dynamic Calculate();

        /// <summary>Pastes the values (a formula's as its value) or the notes of the cells Copy put on the clipboard, from the range's top-left cell.</summary>
        dynamic PasteSpecial([Optional] object Paste, [Optional] object Operation, [Optional] object SkipBlanks, [Optional] object Transpose);

        /// <summary>The table (list object) that holds the range's first cell; null when none does.</summary>
        ListObject ListObject { get; }
    }

    /// <summary>What a range counts and walks through: its cells, or its rows or columns (Range.Rows, Range.Columns).</summary>
    internal enum RangeUnit
    {
        Cells,
        Rows,
        Columns
    }

    /// <summary>
    /// A range: one rectangle of cells (Row1..Column2), or several (Union, SpecialCells, Intersect), as
    /// Excel's areas: Row1..Column2 is then its first area, which its values, formulas and formats are read
    /// from, as in Excel; counting, walking, addressing, writing, selecting and calculating go through all.
    /// </summary>
    public partial class RangeClass : Range
    {
        internal readonly WorksheetClass Sheet;
        internal readonly int Row1, Column1, Row2, Column2;
        private readonly RangeUnit _unit;

        /// <summary>The areas of a range of several, in order; null for one rectangle.</summary>
        private readonly RangeClass[] _areas;

        internal RangeClass(WorksheetClass sheet, int row1, int column1, int row2, int column2, RangeUnit unit = RangeUnit.Cells)
        {
            if (row1 < 1 || column1 < 1 || row2 > A1.MaxRows || column2 > A1.MaxColumns || row1 > row2 || column1 > column2)
                throw A1.Error("The reference is outside the worksheet.");
            Sheet = sheet;
            Row1 = row1;
            Column1 = column1;
            Row2 = row2;
            Column2 = column2;
            _unit = unit;
        }

        /// <summary>A range of the areas (one sheet's rectangles of cells), the first its own rectangle.</summary>
        internal RangeClass(IList<RangeClass> areas)
            : this(areas[0].Sheet, areas[0].Row1, areas[0].Column1, areas[0].Row2, areas[0].Column2)
        {
            if (areas.Count > 1)
                _areas = areas.ToArray();
        }

        internal IList<RangeClass> AreaList => _areas ?? new[] { this };

        private int RowCount => Row2 - Row1 + 1;
        private int ColumnCount => Column2 - Column1 + 1;

        public Application Application => Sheet.Application;
        public Worksheet Worksheet => Sheet;
        public Hyperlinks Hyperlinks => new HyperlinksClass(Sheet, this);
        public dynamic Parent => Sheet;
        public int Row => Row1;
        public int Column => Column1;

        public int Count => _areas != null ? _areas.Sum(area => area.Count) : _unit == RangeUnit.Rows ? RowCount : _unit == RangeUnit.Columns ? ColumnCount : unchecked(RowCount * ColumnCount);
        public Range Rows => new RangeClass(Sheet, Row1, Column1, Row2, Column2, RangeUnit.Rows);
        public Range Columns => new RangeClass(Sheet, Row1, Column1, Row2, Column2, RangeUnit.Columns);
        public Range Cells => _areas != null ? new RangeClass(_areas) : new RangeClass(Sheet, Row1, Column1, Row2, Column2);

        public dynamic Value
        {
            get => Read(cell => cell.GetValue(true), true);
            set => Write(value);
        }

        public dynamic Value2
        {
            get => Read(cell => cell.GetValue(false), true);
            set => Write(value);
        }

        public dynamic Formula
        {
            get => Read(cell => cell.FormulaText);
            set => Write(value);
        }

        /// <summary>The cells' common number format; null when they differ.</summary>
        public dynamic NumberFormat
        {
            get
            {
                string format = Sheet.Peek(Row1, Column1).NumberFormat;
                for (int row = Row1; row <= Row2; row++)
                    for (int column = Column1; column <= Column2; column++)
                        if (Sheet.Peek(row, column).NumberFormat != format)
                            return null;
                return format;
            }
            set
            {
                for (int row = Row1; row <= Row2; row++)
                    for (int column = Column1; column <= Column2; column++)
                        Sheet.WritableCell(row, column).NumberFormat = Convert.ToString(value);
            }
        }

        public AddressIndexer Address => new AddressIndexer(this);

        public string get_Address([Optional] object RowAbsolute, [Optional] object ColumnAbsolute, XlReferenceStyle ReferenceStyle = XlReferenceStyle.xlA1, object External = null, object RelativeTo = null)
        {
            if (_areas != null)
                return string.Join(",", _areas.Select(area => area.get_Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo)));
            var relativeTo = A1.Given(RelativeTo) as RangeClass;
            string address = A1.Format(Row1, Column1, Row2, Column2, A1.ToBool(RowAbsolute, true), A1.ToBool(ColumnAbsolute, true),
                                       ReferenceStyle, relativeTo?.Row1 ?? 1, relativeTo?.Column1 ?? 1);
            if (!A1.ToBool(External, false))
                return address;
            string book = Sheet.Book.Name, sheet = Sheet.Name;
            string prefix = "[" + book + "]" + sheet;
            return (A1.NeedsQuotes(book) || A1.NeedsQuotes(sheet) ? "'" + prefix.Replace("'", "''") + "'" : prefix) + "!" + address;
        }

        public ItemIndexer Item => new ItemIndexer(this);

        public dynamic get_Item(object RowIndex, [Optional] object ColumnIndex) => this[RowIndex, ColumnIndex];

        public OffsetIndexer Offset => new OffsetIndexer(this);

        public Range get_Offset([Optional] object RowOffset, [Optional] object ColumnOffset)
        {
            int rows = A1.ToInt(RowOffset, 0), columns = A1.ToInt(ColumnOffset, 0);
            return new RangeClass(Sheet, Row1 + rows, Column1 + columns, Row2 + rows, Column2 + columns);
        }

        public ResizeIndexer Resize => new ResizeIndexer(this);

        public Range get_Resize([Optional] object RowSize, [Optional] object ColumnSize)
        {
            int rows = A1.ToInt(RowSize, RowCount), columns = A1.ToInt(ColumnSize, ColumnCount);
            if (rows < 1 || columns < 1)
                throw A1.Error("A range has at least one row and one column.");
            return new RangeClass(Sheet, Row1, Column1, Row1 + rows - 1, Column1 + columns - 1);
        }

        public RangeIndexer Range => new RangeIndexer((cell1, cell2) => Sheet.Resolve(cell1, cell2, this));

        [IndexerName("_Default")]
        public dynamic this[object RowIndex, [Optional] object ColumnIndex]
        {
            get
            {
                int index = A1.ToInt(RowIndex, 1);
                object column = A1.Given(ColumnIndex);
                if (column != null)
                {
                    int row = Row1 + index - 1, col = Column1 + ColumnNumber(column) - 1;
                    return new RangeClass(Sheet, row, col, row, col);
                }
                switch (_unit)
                {
                    case RangeUnit.Rows:
                        return new RangeClass(Sheet, Row1 + index - 1, Column1, Row1 + index - 1, Column2, RangeUnit.Rows);
                    case RangeUnit.Columns:
                        return new RangeClass(Sheet, Row1, Column1 + index - 1, Row2, Column1 + index - 1, RangeUnit.Columns);
                    default:
                        int r = Row1 + (index - 1) / ColumnCount, c = Column1 + (index - 1) % ColumnCount;
                        return new RangeClass(Sheet, r, c, r, c);
                }
            }
            set => ((RangeClass)this[RowIndex, ColumnIndex]).Value = value;
        }

        private static int ColumnNumber(object column)
        {
            if (column is string letters)
            {
                if (!A1.TryParseArea(letters + "1", out _, out int number, out _, out _))
                    throw A1.Error("No column " + letters + ".");
                return number;
            }
            return A1.ToInt(column, 1);
        }

        /// <summary>Selects this range on its worksheet, which must be the active one, as in Excel.</summary>
        public object Select()
        {
            Sheet.Select(this, this);
            return true;
        }

        /// <summary>Makes a cell inside the selection the active cell; any other range is selected.</summary>
        public object Activate()
        {
            var selection = Sheet.SelectedRange;
            if (_areas == null && Row1 == Row2 && Column1 == Column2 && selection.Holds(Row1, Column1))
                Sheet.Select(selection, this);
            else
                Sheet.Select(this, this);
            return true;
        }

        public IEnumerator GetEnumerator()
        {
            foreach (var area in AreaList)
                for (int i = 1; i <= area.Count; i++)
                    yield return area[i];
        }

        /// <summary>The cells' values (calculated first where their formulas are the stand-in's to calculate) or another reading.</summary>
        private object Read(Func<Cell, object> read, bool calculated = false)
        {
            if (calculated)
                Calculation.Calculate(this);
            if (Row1 == Row2 && Column1 == Column2)
                return read(Sheet.Peek(Row1, Column1));
            var values = Array.CreateInstance(typeof(object), new[] { RowCount, ColumnCount }, new[] { 1, 1 });
            for (int row = Row1; row <= Row2; row++)
                for (int column = Column1; column <= Column2; column++)
                    values.SetValue(read(Sheet.Peek(row, column)), row - Row1 + 1, column - Column1 + 1);
            return values;
        }

        /// <summary>
        /// Enters a value in each cell as Excel takes typed input; a two-dimensional array fills the cells it
        /// covers, one row of a one-dimensional array the first row.
        /// </summary>
        private void Write(object value)
        {
            if (_areas != null)
            {
                foreach (var area in _areas)
                    area.Write(value);
                return;
            }
            if (value is Array values && values.Rank <= 2)
            {
                int rows = values.Rank == 2 ? values.GetLength(0) : 1, columns = values.GetLength(values.Rank - 1);
                for (int i = 0; i < rows && i < RowCount; i++)
                    for (int j = 0; j < columns && j < ColumnCount; j++)
                    {
                        Sheet.WritableCell(Row1 + i, Column1 + j).Enter(values.Rank == 2
                            ? values.GetValue(values.GetLowerBound(0) + i, values.GetLowerBound(1) + j)
                            : values.GetValue(values.GetLowerBound(0) + j));
                        Sheet.Book.App.Rtd.Entered(Sheet, Row1 + i, Column1 + j);
                    }
            }
            else
            {
                for (int row = Row1; row <= Row2; row++)
                    for (int column = Column1; column <= Column2; column++)
                    {
                        Sheet.WritableCell(row, column).Enter(value);
                        Sheet.Book.App.Rtd.Entered(Sheet, row, column);
                    }
            }
        }
    }
}
