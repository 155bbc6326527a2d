// Stands in for Office (Excel): what a range does to its sheet's cells, rows and columns: hidden rows and
// columns, row heights, outline groups, notes, validation, protection flags, clearing, inserting and
// deleting cells (the cells after them shift; formulas are kept as written), copying and moving, the
// current region, filtering and sorting. Sizes are in points: a row is 15 high unless set, a column 48 wide.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public partial interface Range
    {
        /// <summary>Whether the range's entire rows (or columns) are hidden; null when some are.</summary>
        dynamic Hidden { get; set; }

        dynamic RowHeight { get; set; }
        dynamic Height { get; }
        dynamic Width { get; }
        dynamic Top { get; }
        dynamic Left { get; }
        dynamic UseStandardHeight { get; set; }
        dynamic UseStandardWidth { get; set; }

        dynamic Locked { get; set; }
        dynamic FormulaHidden { get; set; }

        /// <summary>The name of the cells' style ("Normal").</summary>
        dynamic Style { get; set; }

        /// <summary>The number format in the user's language; the stand-in's is the same as NumberFormat.</summary>
        dynamic NumberFormatLocal { get; set; }

        dynamic ReadingOrder { get; set; }

        /// <summary>False when the sheet is protected and a cell of the range is locked.</summary>
        bool AllowEdit { get; }

        /// <summary>The note on the range's first cell; null when it has none.</summary>
        Comment Comment { get; }

        /// <summary>Adds a note to the range's first cell, which must have none.</summary>
        Comment AddComment([Optional] object Text);

        void ClearComments();
        void ClearNotes();

        /// <summary>Empties the cells, their formats and their notes.</summary>
        object Clear();
        object ClearFormats();
        void ClearHyperlinks();
        object ClearOutline();

        /// <summary>Groups the range's entire rows (or columns) one outline level deeper; Ungroup undoes it.</summary>
        object Group([Optional] object Start, [Optional] object End, [Optional] object By, [Optional] object Periods);
        object Ungroup();

        /// <summary>The outline level of the range's first entire row (or column): 1 when it is not grouped.</summary>
        dynamic OutlineLevel { get; set; }

        /// <summary>Fits the entire rows to the standard height, or the entire columns to their longest text.</summary>
        object AutoFit();

        Validation Validation { get; }

        /// <summary>Deletes the cells; the cells below (xlShiftUp) or to the right (xlShiftToLeft) move in.</summary>
        object Delete([Optional] object Shift);

        /// <summary>Inserts empty cells; the cells move down (xlShiftDown) or right (xlShiftToRight).</summary>
        object Insert([Optional] object Shift, [Optional] object CopyOrigin);

        /// <summary>Copies the cells to the destination's top-left cell; with none, onto the clipboard (CutCopyMode xlCopy), which PasteSpecial pastes.</summary>
        object Copy([Optional] object Destination);

        /// <summary>Moves the cells to the destination's top-left cell.</summary>
        object Cut([Optional] object Destination);

        /// <summary>Fills the range from its top row (FillDown), bottom row (FillUp), left column (FillRight)
        /// or right column (FillLeft), each cell as Copy takes it.</summary>
        object FillDown();
        object FillUp();
        object FillLeft();
        object FillRight();

        /// <summary>Puts a picture of the range, of its size, on the clipboard.</summary>
        object CopyPicture(XlPictureAppearance Appearance = XlPictureAppearance.xlScreen, XlCopyPictureFormat Format = XlCopyPictureFormat.xlPicture);

        /// <summary>The block of filled cells around the range, bounded by empty rows and columns.</summary>
        Range CurrentRegion { get; }

        /// <summary>With no field, turns the sheet's filter on (on this range's current region) or off; with a field
        /// (1-based within the filter's columns), sets that column's criteria, or clears them when none are given.</summary>
        object AutoFilter([Optional] object Field, [Optional] object Criteria1, XlAutoFilterOperator Operator = XlAutoFilterOperator.xlAnd,
            object Criteria2 = null, object VisibleDropDown = null);

        /// <summary>Sorts the range's rows (or, with xlSortRows, its columns) by up to three keys: numbers before text,
        /// then empty cells; a header row stays in place when Header is xlYes.</summary>
        object Sort([Optional] object Key1, XlSortOrder Order1 = XlSortOrder.xlAscending, object Key2 = null, object Type = null,
            XlSortOrder Order2 = XlSortOrder.xlAscending, object Key3 = null, XlSortOrder Order3 = XlSortOrder.xlAscending,
            XlYesNoGuess Header = XlYesNoGuess.xlNo, object OrderCustom = null, object MatchCase = null,
            XlSortOrientation Orientation = XlSortOrientation.xlSortColumns, XlSortMethod SortMethod = XlSortMethod.xlPinYin,
            XlSortDataOption DataOption1 = XlSortDataOption.xlSortNormal, XlSortDataOption DataOption2 = XlSortDataOption.xlSortNormal,
            XlSortDataOption DataOption3 = XlSortDataOption.xlSortNormal);

        /// <summary>A what-if data table; the stand-in calculates nothing, so it refuses.</summary>
        object Table([Optional] object RowInput, [Optional] object ColumnInput);
    }

    public partial class RangeClass
    {
        private const double StandardHeight = 15, StandardWidth = 48;

        private bool WholeRows => _unit == RangeUnit.Rows || (Column1 == 1 && Column2 == A1.MaxColumns);
        private bool WholeColumns => _unit == RangeUnit.Columns || (Row1 == 1 && Row2 == A1.MaxRows);

        private IEnumerable<int> RowNumbers => Enumerable.Range(Row1, RowCount);
        private IEnumerable<int> ColumnNumbers => Enumerable.Range(Column1, ColumnCount);

        public dynamic Hidden
        {
            get
            {
                var (set, lines) = Lines("Hidden");
                int hidden = lines.Count(set.Contains);
                return hidden == 0 ? false : hidden == lines.Count() ? (object)true : null;
            }
            set
            {
                var (set, lines) = Lines("Hidden");
                foreach (int line in lines.ToList())
                {
                    if (Convert.ToBoolean(value))
                        set.Add(line);
                    else
                        set.Remove(line);
                }
            }
        }

        /// <summary>The hidden set and the numbers of the entire rows or columns; other ranges fail, as in Excel.</summary>
        private (HashSet<int>, IEnumerable<int>) Lines(string property)
        {
            if (WholeRows)
                return (Sheet.HiddenRows, RowNumbers);
            if (WholeColumns)
                return (Sheet.HiddenColumns, ColumnNumbers);
            throw A1.Error("Unable to set the " + property + " property of the Range class: select entire rows or columns.");
        }

        private double HeightOf(int row) => Sheet.HiddenRows.Contains(row) ? 0 : Sheet.RowHeights.TryGetValue(row, out double height) ? height : StandardHeight;
        /// <summary>
        /// Every visible column counts as 48 points here, whatever ColumnWidth its cells carry
        /// (AutoFit's included). So Width and Left never follow a set width, unlike Excel, where
        /// they follow each column's width.
        /// </summary>
        private double WidthOf(int column) => Sheet.HiddenColumns.Contains(column) ? 0 : StandardWidth;

        public dynamic RowHeight
        {
            get
            {
                var heights = RowNumbers.Select(row => Sheet.RowHeights.TryGetValue(row, out double h) ? h : StandardHeight).Distinct().Take(2).ToList();
                return heights.Count == 1 ? (object)heights[0] : null;
            }
            set
            {
                double height = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                if (height < 0 || height > 409)
                    throw A1.Error("Unable to set the RowHeight property of the Range class.");
                foreach (int row in RowNumbers)
                    Sheet.RowHeights[row] = height;
            }
        }

        public dynamic Height => RowNumbers.Sum(HeightOf);
        public dynamic Width => ColumnNumbers.Sum(WidthOf);
        public dynamic Top => Enumerable.Range(1, Row1 - 1).Sum(HeightOf);
        public dynamic Left => Enumerable.Range(1, Column1 - 1).Sum(WidthOf);

        public dynamic UseStandardHeight
        {
            get => RowNumbers.All(row => !Sheet.RowHeights.ContainsKey(row));
            set
            {
                if (Convert.ToBoolean(value))
                    foreach (int row in RowNumbers)
                        Sheet.RowHeights.Remove(row);
            }
        }

        /// <summary>The stand-in's columns all have the standard width.</summary>
        public dynamic UseStandardWidth { get => true; set { } }

        public dynamic Locked { get => GetFormat("Locked"); set => SetFormat("Locked", value); }
        public dynamic FormulaHidden { get => GetFormat("FormulaHidden"); set => SetFormat("FormulaHidden", value); }
        public dynamic Style { get => GetFormat("Style"); set => SetFormat("Style", Convert.ToString(value is Style style ? style.Name : value)); }
        public dynamic NumberFormatLocal { get => NumberFormat; set => NumberFormat = value; }
        public dynamic ReadingOrder { get => GetFormat("ReadingOrder"); set => SetFormat("ReadingOrder", value); }
        public bool AllowEdit => !Sheet.ProtectContents || Equals(GetFormat("Locked"), false);

        public Comment Comment => Sheet.NoteList.Find(n => n.Row == Row1 && n.Column == Column1);

        public Comment AddComment([Optional] object Text)
        {
            if (Comment != null)
                throw A1.Error("AddComment method of Range class failed: the cell has a note.");
            var note = new CommentClass(Sheet, Row1, Column1, Convert.ToString(A1.Given(Text), CultureInfo.InvariantCulture));
            Sheet.NoteList.Add(note);
            return note;
        }

        public void ClearComments() => Sheet.NoteList.RemoveAll(n => Holds(n.Row, n.Column));
        public void ClearNotes() => ClearComments();

        public object Clear()
        {
            ClearContents();
            ClearFormats();
            ClearComments();
            return true;
        }

        public object ClearFormats()
        {
            foreach (var (row, column) in AllCells())
            {
                var cell = Sheet.Peek(row, column);
                if (cell != Cell.Empty)
                {
                    cell.Formats = null;
                    cell.NumberFormat = Cell.General;
                }
            }
            return true;
        }

        public void ClearHyperlinks() => Sheet.HyperlinkList.RemoveAll(h => Holds(h.Row, h.Column));

        public object ClearOutline()
        {
            foreach (int row in RowNumbers)
                Sheet.RowLevels.Remove(row);
            foreach (int column in ColumnNumbers)
                Sheet.ColumnLevels.Remove(column);
            return true;
        }

        /// <summary>
        /// Start, End, By and Periods are ignored here; Excel uses them only to group pivot-table
        /// fields.
        /// </summary>
        public object Group([Optional] object Start, [Optional] object End, [Optional] object By, [Optional] object Periods)
        {
            var (levels, lines) = OutlineLines("Group");
            foreach (int line in lines)
            {
                levels.TryGetValue(line, out int level);
                if (level == 7)
                    throw A1.Error("Group method of Range class failed: outlines have at most eight levels.");
                levels[line] = level + 1;
            }
            return true;
        }

        public object Ungroup()
        {
            var (levels, lines) = OutlineLines("Ungroup");
            if (!lines.Any(levels.ContainsKey))
                throw A1.Error("Ungroup method of Range class failed: the cells are not grouped.");
            foreach (int line in lines)
            {
                if (levels.TryGetValue(line, out int level))
                {
                    if (level <= 1)
                        levels.Remove(line);
                    else
                        levels[line] = level - 1;
                }
            }
            return true;
        }

        public object AutoFit()
        {
            if (WholeRows)
            {
                foreach (int row in RowNumbers)
                    Sheet.RowHeights.Remove(row);
                return true;
            }
            if (!WholeColumns)
                throw A1.Error("AutoFit method of Range class failed: select entire rows or columns.");
            foreach (int column in ColumnNumbers)
            {
                var cells = Sheet.UsedCells().Where(c => c.Column == column).Select(c => new RangeClass(Sheet, c.Row, column, c.Row, column)).ToList();
                // The width is the character count of the longest shown text, set as a format on
                // each used cell of the column. An empty column is left as it was, and Width still
                // reads 48 points a column. Excel measures the text as drawn and sizes the column
                // itself.
                double width = cells.Select(c => Convert.ToString(c.Text).Length).DefaultIfEmpty(0).Max();
                foreach (var cell in cells)
                    cell.SetFormat("ColumnWidth", width);
            }
            return true;
        }

        public dynamic OutlineLevel
        {
            get
            {
                var (levels, lines) = OutlineLines("OutlineLevel");
                return (levels.TryGetValue(lines[0], out int level) ? level : 0) + 1;
            }
            set
            {
                int level = Convert.ToInt32(value, CultureInfo.InvariantCulture);
                if (level < 1 || level > 8)
                    throw A1.Error("Unable to set the OutlineLevel property of the Range class.");
                var (levels, lines) = OutlineLines("OutlineLevel");
                foreach (int line in lines)
                {
                    if (level == 1)
                        levels.Remove(line);
                    else
                        levels[line] = level - 1;
                }
            }
        }

        private (Dictionary<int, int>, List<int>) OutlineLines(string method)
        {
            if (WholeRows)
                return (Sheet.RowLevels, RowNumbers.ToList());
            if (WholeColumns)
                return (Sheet.ColumnLevels, ColumnNumbers.ToList());
            throw A1.Error(method + " method of Range class failed: select entire rows or columns.");
        }

        public Validation Validation => new ValidationClass(this);

        public object Delete([Optional] object Shift)
        {
            Sheet.ThrowIfProtected();
            // When Shift is omitted and the range is neither entire rows nor entire columns, this
            // always shifts up, unlike Excel, which chooses the direction from the range's shape.
            bool up = WholeRows || (!WholeColumns && A1.ToInt(Shift, (int)XlDeleteShiftDirection.xlShiftUp) == (int)XlDeleteShiftDirection.xlShiftUp);
            if (up)
                Sheet.ShiftRows(Row2 + 1, Column1, Column2, -RowCount);
            else
                Sheet.ShiftColumns(Column2 + 1, Row1, Row2, -ColumnCount);
            return true;
        }

        public object Insert([Optional] object Shift, [Optional] object CopyOrigin)
        {
            Sheet.ThrowIfProtected();
            // When Shift is omitted, this always shifts down, where Excel chooses by the range's
            // shape. CopyOrigin is ignored, while in Excel it picks which neighbouring cells'
            // formats the new cells take.
            bool down = WholeRows || (!WholeColumns && A1.ToInt(Shift, (int)XlInsertShiftDirection.xlShiftDown) == (int)XlInsertShiftDirection.xlShiftDown);
            if (down)
                Sheet.ShiftRows(Row1, Column1, Column2, RowCount);
            else
                Sheet.ShiftColumns(Column1, Row1, Row2, ColumnCount);
            return true;
        }

        public object Copy([Optional] object Destination)
        {
            var destination = A1.Given(Destination) as RangeClass;
            if (destination == null)
            {
                Sheet.Book.App.CopiedCells = this;
                Sheet.Book.App.CutCopyMode = XlCutCopyMode.xlCopy;
                return true;
            }
            var copies = AllCells().Select(c => (c.Item1 - Row1, c.Item2 - Column1, Sheet.Peek(c.Item1, c.Item2).Copy())).ToList();
            destination.Sheet.ThrowIfProtected();
            foreach (var (rows, columns, cell) in copies)
                destination.Sheet.Put(destination.Row1 + rows, destination.Column1 + columns, cell);
            return true;
        }

        public object Cut([Optional] object Destination)
        {
            var destination = A1.Given(Destination) as RangeClass ?? throw A1.Error("The stand-in has no clipboard: Cut needs a destination.");
            Sheet.ThrowIfProtected();
            var moved = AllCells().Select(c => (c.Item1 - Row1, c.Item2 - Column1, Sheet.Peek(c.Item1, c.Item2).Copy())).ToList();
            foreach (var (row, column) in AllCells().ToList())
                Sheet.Put(row, column, null);
            destination.Sheet.ThrowIfProtected();
            foreach (var (rows, columns, cell) in moved)
                destination.Sheet.Put(destination.Row1 + rows, destination.Column1 + columns, cell);
            return true;
        }

        public object FillDown() => Fill(new RangeClass(Sheet, Row1, Column1, Row1, Column2), RowCount, 1, 0);
        public object FillUp() => Fill(new RangeClass(Sheet, Row2, Column1, Row2, Column2), RowCount, -1, 0);
        public object FillRight() => Fill(new RangeClass(Sheet, Row1, Column1, Row2, Column1), ColumnCount, 0, 1);
        public object FillLeft() => Fill(new RangeClass(Sheet, Row1, Column2, Row2, Column2), ColumnCount, 0, -1);

        private object Fill(RangeClass edge, int count, int rowStep, int columnStep)
        {
            for (int i = 1; i < count; i++)
                edge.Copy(new RangeClass(Sheet, edge.Row1 + i * rowStep, edge.Column1 + i * columnStep, edge.Row2 + i * rowStep, edge.Column2 + i * columnStep));
            return true;
        }

        public object CopyPicture(XlPictureAppearance Appearance = XlPictureAppearance.xlScreen, XlCopyPictureFormat Format = XlCopyPictureFormat.xlPicture)
        {
            // Appearance and Format are ignored, unlike Excel, which uses them for the picture's
            // look and kind. The picture is always the blank one of the range's Width and Height
            // in points.
            Microsoft.Office.Core.PictureClipboard.Copy((double)Width, (double)Height);
            return true;
        }

        public Range CurrentRegion
        {
            get
            {
                int r1 = Row1, c1 = Column1, r2 = Row2, c2 = Column2;
                bool Filled(int row, int column) => row >= 1 && column >= 1 && row <= A1.MaxRows && column <= A1.MaxColumns &&
                                                    (Sheet.Peek(row, column).Constant != null || Sheet.Peek(row, column).Formula != null);
                for (bool grown = true; grown;)
                {
                    grown = false;
                    if (r1 > 1 && Enumerable.Range(c1 - 1, c2 - c1 + 3).Any(c => Filled(r1 - 1, c))) { r1--; grown = true; }
                    if (r2 < A1.MaxRows && Enumerable.Range(c1 - 1, c2 - c1 + 3).Any(c => Filled(r2 + 1, c))) { r2++; grown = true; }
                    if (c1 > 1 && Enumerable.Range(r1 - 1, r2 - r1 + 3).Any(r => Filled(r, c1 - 1))) { c1--; grown = true; }
                    if (c2 < A1.MaxColumns && Enumerable.Range(r1 - 1, r2 - r1 + 3).Any(r => Filled(r, c2 + 1))) { c2++; grown = true; }
                }
                return new RangeClass(Sheet, r1, c1, r2, c2);
            }
        }

        public object AutoFilter([Optional] object Field, [Optional] object Criteria1, XlAutoFilterOperator Operator = XlAutoFilterOperator.xlAnd,
            object Criteria2 = null, object VisibleDropDown = null)
        {
            if (A1.Given(Field) == null)
            {
                if (Sheet.Filter != null)
                    Sheet.Filter.Remove();
                else
                    Sheet.Filter = new AutoFilterClass((RangeClass)(RowCount == 1 && ColumnCount == 1 ? CurrentRegion : this));
                return true;
            }
            if (Sheet.Filter == null)
                Sheet.Filter = new AutoFilterClass((RangeClass)(RowCount == 1 && ColumnCount == 1 ? CurrentRegion : this));
            Sheet.Filter.Set(A1.ToInt(Field, 1), A1.Given(Criteria1), Operator, A1.Given(Criteria2));
            return true;
        }

        public object Sort([Optional] object Key1, XlSortOrder Order1 = XlSortOrder.xlAscending, object Key2 = null, object Type = null,
            XlSortOrder Order2 = XlSortOrder.xlAscending, object Key3 = null, XlSortOrder Order3 = XlSortOrder.xlAscending,
            XlYesNoGuess Header = XlYesNoGuess.xlNo, object OrderCustom = null, object MatchCase = null,
            XlSortOrientation Orientation = XlSortOrientation.xlSortColumns, XlSortMethod SortMethod = XlSortMethod.xlPinYin,
            XlSortDataOption DataOption1 = XlSortDataOption.xlSortNormal, XlSortDataOption DataOption2 = XlSortDataOption.xlSortNormal,
            XlSortDataOption DataOption3 = XlSortDataOption.xlSortNormal)
        {
            Sheet.ThrowIfProtected();
            // Keys count only as Range objects: a key given as text, which Excel accepts, is
            // dropped. Only xlYes keeps a header, so xlGuess sorts the top line with the rest
            // instead of guessing as Excel does. Type, OrderCustom, SortMethod and the data
            // options are ignored.
            bool byRows = Orientation == XlSortOrientation.xlSortColumns;
            var keys = new[] { (Key1, Order1), (Key2, Order2), (Key3, Order3) }
                .Where(k => A1.Given(k.Item1) is RangeClass)
                .Select(k => (Index: byRows ? ((RangeClass)k.Item1).Column1 - Column1 : ((RangeClass)k.Item1).Row1 - Row1, k.Item2))
                .ToList();
            if (keys.Count == 0)
                throw A1.Error("Sort method of Range class failed: no sort key.");
            bool caseSensitive = A1.ToBool(MatchCase, false);
            int lines = byRows ? RowCount : ColumnCount, across = byRows ? ColumnCount : RowCount;
            int first = Header == XlYesNoGuess.xlYes ? 1 : 0;
            Cell At(int line, int i) => byRows ? Sheet.Peek(Row1 + line, Column1 + i) : Sheet.Peek(Row1 + i, Column1 + line);
            var order = Enumerable.Range(first, lines - first).Select(line => Enumerable.Range(0, across).Select(i => At(line, i).Copy()).ToArray()).ToList();
            var comparer = Comparer<Cell[]>.Create((a, b) =>
            {
                foreach (var (index, direction) in keys)
                {
                    int compared = CompareValues(a[index].Constant, b[index].Constant, caseSensitive, direction == XlSortOrder.xlDescending);
                    if (compared != 0)
                        return compared;
                }
                return 0;
            });
            var sorted = order.Select((line, position) => (line, position)).OrderBy(p => p.line, comparer).ThenBy(p => p.position).Select(p => p.line).ToList();
            for (int line = first; line < lines; line++)
                for (int i = 0; i < across; i++)
                {
                    if (byRows)
                        Sheet.Put(Row1 + line, Column1 + i, sorted[line - first][i]);
                    else
                        Sheet.Put(Row1 + i, Column1 + line, sorted[line - first][i]);
                }
            return true;
        }

        /// <summary>Numbers before text before flags, empty cells last in either direction.</summary>
        private static int CompareValues(object a, object b, bool caseSensitive, bool descending)
        {
            if (a == null || b == null)
                return a == null ? (b == null ? 0 : 1) : -1;
            int Rank(object v) => v is double ? 0 : v is string ? 1 : 2;
            int compared = Rank(a) != Rank(b) ? Rank(a).CompareTo(Rank(b))
                : a is string x ? string.Compare(x, (string)b, caseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase)
                : ((IComparable)a).CompareTo(b);
            return descending ? -compared : compared;
        }

        public object Table([Optional] object RowInput, [Optional] object ColumnInput)
        {
            throw A1.Error("Table method of Range class failed: the stand-in calculates no data tables.");
        }
    }
}
