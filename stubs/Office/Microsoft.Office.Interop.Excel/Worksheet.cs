// Stands in for Office (Excel): a worksheet, its cells and selection, and the class behind it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("DB44140D-A9DA-4B30-A8BA-1DBEE40348DE")]
    public interface _Worksheet
    {
        string Name { get; set; }

        /// <summary>The sheet's 1-based position in its workbook.</summary>
        int Index { get; }

        dynamic Parent { get; }
        Application Application { get; }
        RangeIndexer Range { get; }
        Range Cells { get; }
        Range Rows { get; }
        Range Columns { get; }
        Names Names { get; }
        void Activate();
        void Select([Optional] object Replace);

        /// <summary>Removes the tracer arrows; the stand-in draws none.</summary>
        void ClearArrows();
        XlSheetType Type { get; }

        /// <summary>The hyperlinks of the sheet's cells.</summary>
        Hyperlinks Hyperlinks { get; }

        /// <summary>The sheet's drawing objects: the pictures pasted on it.</summary>
        Shapes Shapes { get; }

        /// <summary>Pastes the clipboard's picture at the destination (the selection when left out) as a
        /// picture shape; with nothing to paste, it fails as Excel does.</summary>
        void Paste([Optional] object Destination, [Optional] object Link);

        /// <summary>The sheet's name in code ("Sheet1" as it was made).</summary>
        string CodeName { get; }

        XlSheetVisibility Visible { get; set; }

        /// <summary>From the first to the last cell that holds a value or formula; A1 on an empty sheet.</summary>
        Range UsedRange { get; }

        /// <summary>The notes on the sheet's cells.</summary>
        Comments Comments { get; }

        /// <summary>The sheet's outline, whose levels ShowLevels shows.</summary>
        Outline Outline { get; }

        bool ProtectContents { get; }

        /// <summary>Protects the cells; Unprotect takes the same password back.</summary>
        void Protect([Optional] object Password, [Optional] object DrawingObjects, [Optional] object Contents, [Optional] object Scenarios,
            [Optional] object UserInterfaceOnly);
        void Unprotect([Optional] object Password);

        /// <summary>Copies the sheet, its cells and notes, before or after a sheet of its workbook or of another.</summary>
        void Copy([Optional] object Before, [Optional] object After);

        /// <summary>The sheet's filter; null when it has none.</summary>
        AutoFilter AutoFilter { get; }

        /// <summary>True while the sheet has a filter; false removes it and shows its rows.</summary>
        bool AutoFilterMode { get; set; }

        /// <summary>Whether the sheet's filter hides rows (a column's criteria are set).</summary>
        bool FilterMode { get; }

        /// <summary>A cell whose formula refers to itself; the stand-in calculates nothing, so none.</summary>
        Range CircularReference { get; }

        /// <summary>The embedded charts (a ChartObjects), or one by its 1-based index or name.</summary>
        object ChartObjects([Optional] object Index);

        /// <summary>The sheet's tables; the stand-in makes none.</summary>
        ListObjects ListObjects { get; }

        /// <summary>The sheet's pivot tables, or one by index; the stand-in makes none.</summary>
        object PivotTables([Optional] object Index);

        PageSetup PageSetup { get; }

        bool DisplayPageBreaks { get; set; }

        /// <summary>Removes the sheet from its workbook; a workbook keeps at least one sheet.</summary>
        void Delete();
    }

    [ComImport, Guid("7DC4450D-997F-4515-9E5B-6DDB40CDBE49")]
    public interface Worksheet : _Worksheet
    {
    }

    public class WorksheetClass : Worksheet
    {
        internal readonly WorkbookClass Book;
        private readonly Dictionary<long, Cell> _cells = new Dictionary<long, Cell>();
        internal readonly List<HyperlinkClass> HyperlinkList = new List<HyperlinkClass>();
        internal readonly List<ShapeClass> ShapeList = new List<ShapeClass>();
        internal int ShapesMade;
        private string _name;

        internal readonly List<CommentClass> NoteList = new List<CommentClass>();
        internal readonly HashSet<int> HiddenRows = new HashSet<int>(), HiddenColumns = new HashSet<int>();
        internal readonly Dictionary<int, double> RowHeights = new Dictionary<int, double>();
        internal readonly Dictionary<int, int> RowLevels = new Dictionary<int, int>(), ColumnLevels = new Dictionary<int, int>();
        internal AutoFilterClass Filter;
        private string _password;

        internal WorksheetClass(WorkbookClass book, string name)
        {
            Book = book;
            _name = name;
            CodeName = name;
            SelectedRange = ActiveCellRange = new RangeClass(this, 1, 1, 1, 1);
        }

        public string CodeName { get; }
        public XlSheetVisibility Visible { get; set; } = XlSheetVisibility.xlSheetVisible;
        public Comments Comments => new CommentsClass(this);
        public bool ProtectContents => _password != null;
        public Range CircularReference => null;
        public ListObjects ListObjects => new ListObjectsClass();
        public PageSetup PageSetup { get; } = new PageSetupClass();
        public bool DisplayPageBreaks { get; set; }

        public void Delete()
        {
            if (Book.SheetList.Count == 1)
                throw A1.Error("A workbook must contain at least one visible worksheet.");
            int index = Index;
            Book.SheetList.Remove(this);
            if (Book.ActiveSheetObject == this)
                Book.ActivateSheet(Book.SheetList[Math.Min(index, Book.SheetList.Count) - 1]);
        }

        /// <summary>The cells that hold a value, a formula or a note.</summary>
        public Range UsedRange
        {
            get
            {
                var cells = UsedCells().Concat(NoteList.Select(note => (note.Row, note.Column))).ToList();
                return cells.Count == 0 ? new RangeClass(this, 1, 1, 1, 1)
                    : new RangeClass(this, cells.Min(c => c.Row), cells.Min(c => c.Column), cells.Max(c => c.Row), cells.Max(c => c.Column));
            }
        }

        public void Protect([Optional] object Password, [Optional] object DrawingObjects, [Optional] object Contents, [Optional] object Scenarios,
            [Optional] object UserInterfaceOnly)
        {
            _password = Convert.ToString(A1.Given(Password)) ?? "";
        }

        public void Unprotect([Optional] object Password)
        {
            if (_password != null && _password != (Convert.ToString(A1.Given(Password)) ?? ""))
                throw A1.Error("The password you supplied is not correct.");
            _password = null;
        }

        /// <summary>Refuses to change a protected sheet's cells, as Excel does.</summary>
        internal void ThrowIfProtected()
        {
            if (_password != null)
                throw A1.Error("The cell or chart you're trying to change is on a protected sheet.");
        }

        public void Copy([Optional] object Before, [Optional] object After)
        {
            var book = (A1.Given(Before) as WorksheetClass ?? A1.Given(After) as WorksheetClass)?.Book ?? Book;
            string name = Name;
            for (int number = 2; book.FindSheet(name) != null; number++)
                name = Name + " (" + number + ")";
            var copy = new WorksheetClass(book, name);
            foreach (var pair in _cells)
                copy._cells[pair.Key] = pair.Value.Copy();
            foreach (var note in NoteList)
                copy.NoteList.Add(new CommentClass(copy, note.Row, note.Column, note.Text()));
            int position = A1.Given(Before) is WorksheetClass before ? before.Index - 1 : A1.Given(After) is WorksheetClass after ? after.Index : book.SheetList.Count;
            book.SheetList.Insert(position, copy);
            copy.Activate();
        }

        public AutoFilter AutoFilter => Filter;

        public bool FilterMode => Filter != null && Filter.Filters.Cast<Filter>().Any(filter => filter.On);

        public bool AutoFilterMode
        {
            get => Filter != null;
            set
            {
                if (value)
                    throw A1.Error("AutoFilterMode can only be turned off; Range.AutoFilter turns a filter on.");
                Filter?.Remove();
            }
        }

        public object ChartObjects([Optional] object Index)
        {
            var charts = new ChartObjectsClass(this);
            return A1.Given(Index) != null ? charts.Item(Index) : (object)charts;
        }

        public object PivotTables([Optional] object Index)
        {
            if (A1.Given(Index) != null)
                throw A1.Error("The sheet has no pivot table " + Index + ".");
            return new object[0];
        }

        internal RangeClass SelectedRange { get; private set; }

        /// <summary>The chart object selected on the sheet (the selection, its chart the active chart) until a range is.</summary>
        internal ChartObjectClass SelectedChart;
        internal RangeClass ActiveCellRange { get; private set; }

        public string Name
        {
            get => _name;
            set
            {
                if (string.IsNullOrEmpty(value) || value.Length > 31 || value.IndexOfAny(new[] { ':', '\\', '/', '?', '*', '[', ']' }) >= 0)
                    throw A1.Error("That name isn't valid for a sheet.");
                if (Book.FindSheet(value) is WorksheetClass other && other != this)
                    throw A1.Error("Another sheet is named " + value + ".");
                _name = value;
            }
        }

        public int Index => Book.SheetList.IndexOf(this) + 1;
        public Hyperlinks Hyperlinks => new HyperlinksClass(this);
        public dynamic Parent => Book;
        public Application Application => Book.App;
        public RangeIndexer Range => new RangeIndexer((cell1, cell2) => Resolve(cell1, cell2, null));
        public Range Cells => new RangeClass(this, 1, 1, A1.MaxRows, A1.MaxColumns);
        public Range Rows => new RangeClass(this, 1, 1, A1.MaxRows, A1.MaxColumns, RangeUnit.Rows);
        public Range Columns => new RangeClass(this, 1, 1, A1.MaxRows, A1.MaxColumns, RangeUnit.Columns);
        public Names Names => new NamesClass(Book, this);
        public Outline Outline => new OutlineClass(this);
        public Shapes Shapes => new ShapesClass(this);

        public void Paste([Optional] object Destination, [Optional] object Link)
        {
            var image = Microsoft.Office.Core.PictureClipboard.Pasted()
                ?? throw A1.Error("Paste method of Worksheet class failed: the clipboard holds no picture.");
            var at = A1.Given(Destination) as RangeClass ?? SelectedRange;
            ShapeList.Add(new ShapeClass(++ShapesMade, "Picture " + ShapesMade, Microsoft.Office.Core.MsoShapeType.msoPicture, at, image.Width, image.Height));
        }

        public void Activate()
        {
            Book.Activate();
            Book.ActivateSheet(this);
        }

        public void Select([Optional] object Replace) => Activate();

        public void ClearArrows()
        {
        }

        public XlSheetType Type => XlSheetType.xlWorksheet;

        /// <summary>The cell as it stands, empty where nothing was entered.</summary>
        internal Cell Peek(int row, int column)
        {
            return _cells.TryGetValue(Key(row, column), out Cell cell) ? cell : Cell.Empty;
        }

        /// <summary>The cell to write to.</summary>
        internal Cell WritableCell(int row, int column)
        {
            long key = Key(row, column);
            if (!_cells.TryGetValue(key, out Cell cell))
                _cells[key] = cell = new Cell();
            return cell;
        }

        private static long Key(int row, int column) => (long)row * (A1.MaxColumns + 1) + column;

        /// <summary>Puts a cell in place; null empties it.</summary>
        internal void Put(int row, int column, Cell cell)
        {
            if (cell == null)
                _cells.Remove(Key(row, column));
            else
                _cells[Key(row, column)] = cell;
        }

        /// <summary>
        /// Moves the cells and notes of the columns from the row on by count rows: down when count is positive,
        /// up when negative, where the rows moved over are lost.
        /// </summary>
        internal void ShiftRows(int fromRow, int column1, int column2, int count)
        {
            Shift((row, column) => column >= column1 && column <= column2 && row >= Math.Min(fromRow, fromRow + count),
                  (row, column) => row >= fromRow ? (row + count, column) : ((int, int)?)null);
        }

        /// <summary>As ShiftRows, across: the cells of the rows from the column on move by count columns.</summary>
        internal void ShiftColumns(int fromColumn, int row1, int row2, int count)
        {
            Shift((row, column) => row >= row1 && row <= row2 && column >= Math.Min(fromColumn, fromColumn + count),
                  (row, column) => column >= fromColumn ? (row, column + count) : ((int, int)?)null);
        }

        private void Shift(Func<int, int, bool> affected, Func<int, int, (int Row, int Column)?> target)
        {
            var moved = new List<(int, int, Cell)>();
            foreach (var pair in _cells.ToList())
            {
                int row = (int)(pair.Key / (A1.MaxColumns + 1)), column = (int)(pair.Key % (A1.MaxColumns + 1));
                if (!affected(row, column))
                    continue;
                _cells.Remove(pair.Key);
                if (target(row, column) is (int Row, int Column) to && to.Row >= 1 && to.Row <= A1.MaxRows && to.Column >= 1 && to.Column <= A1.MaxColumns)
                    moved.Add((to.Row, to.Column, pair.Value));
            }
            foreach (var (row, column, cell) in moved)
                _cells[Key(row, column)] = cell;
            foreach (var note in NoteList.ToList())
            {
                if (!affected(note.Row, note.Column))
                    continue;
                NoteList.Remove(note);
                if (target(note.Row, note.Column) is (int Row, int Column) to && to.Row >= 1 && to.Column >= 1)
                    NoteList.Add(new CommentClass(this, to.Row, to.Column, note.Text()));
            }
        }

        /// <summary>The cells that hold something.</summary>
        internal IEnumerable<(int Row, int Column)> UsedCells()
        {
            foreach (var pair in _cells)
                if (pair.Value.Formula != null || pair.Value.Constant != null)
                    yield return ((int)(pair.Key / (A1.MaxColumns + 1)), (int)(pair.Key % (A1.MaxColumns + 1)));
        }

        internal void Select(RangeClass selection, RangeClass activeCell)
        {
            if (Book.App.ActiveBook != Book || Book.ActiveSheetObject != this)
                throw A1.Error("Select method of Range class failed: the sheet isn't active.");
            bool changed = selection.get_Address() != SelectedRange.get_Address();
            SelectedRange = selection;
            SelectedChart = null;
            ActiveCellRange = new RangeClass(this, activeCell.Row1, activeCell.Column1, activeCell.Row1, activeCell.Column1);
            if (changed)
                Book.App.OnSheetSelectionChange(this, selection);
        }

        /// <summary>
        /// Range[Cell1, Cell2]: an address ("B2", "A1:C3", "Sheet2!A1"), a defined name or a range; with
        /// Cell2 the area that spans both. An address without a sheet counts from origin's top-left cell.
        /// </summary>
        internal Range Resolve(object cell1, object cell2, RangeClass origin)
        {
            RangeClass first = Area(cell1, origin), second = A1.Given(cell2) == null ? first : Area(cell2, origin);
            if (first.Sheet != second.Sheet)
                throw A1.Error("The two cells are on different sheets.");
            return new RangeClass(first.Sheet, Math.Min(first.Row1, second.Row1), Math.Min(first.Column1, second.Column1),
                                  Math.Max(first.Row2, second.Row2), Math.Max(first.Column2, second.Column2));
        }

        private RangeClass Area(object cell, RangeClass origin)
        {
            if (cell is RangeClass range)
                return range;
            string reference = Convert.ToString(A1.Given(cell)) ?? "";
            string area = A1.SplitSheet(reference, out string sheetName);
            WorksheetClass sheet = this;
            if (sheetName != null)
            {
                sheet = Book.FindSheet(sheetName) ?? throw A1.Error("No sheet " + sheetName + ".");
                origin = null;
            }
            if (A1.TryParseArea(area, out int row1, out int column1, out int row2, out int column2))
            {
                int rows = origin == null ? 0 : origin.Row1 - 1, columns = origin == null ? 0 : origin.Column1 - 1;
                return new RangeClass(sheet, row1 + rows, column1 + columns, row2 + rows, column2 + columns);
            }
            NameClass name = Book.FindName(reference, this);
            if (name != null)
                return (RangeClass)name.RefersToRange;
            throw A1.Error("Method 'Range' failed: no range " + reference + ".");
        }
    }
}
