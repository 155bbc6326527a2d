// Stands in for Office (Word): a table's rows, columns and cells, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("517835C9-9F56-4D36-8CA8-0FD586F823D8")]
    public interface Table
    {
        Rows Rows { get; }
        Columns Columns { get; }

        /// <summary>The cell at a 1-based row and column.</summary>
        Cell Cell(int Row, int Column);

        /// <summary>The table's identifying label (kept with the table).</summary>
        string ID { get; set; }

        /// <summary>Where the table stands in its document's text (the stand-in's tables take none of its characters).</summary>
        Range Range { get; }

        /// <summary>The table's outside borders.</summary>
        Borders Borders { get; }

        /// <summary>The space in points between the cells' text and their edges.</summary>
        float LeftPadding { get; set; }
        float RightPadding { get; set; }
        float TopPadding { get; set; }
        float BottomPadding { get; set; }
    }

    public class TableClass : Table
    {
        private readonly CellClass[,] _cells;
        private readonly DocumentClass _document;

        internal TableClass(DocumentClass document, int position, int rows, int columns, float width)
        {
            _document = document;
            Position = position;
            Heights = new float[rows];
            Widths = new float[columns];
            for (int column = 0; column < columns; column++)
                Widths[column] = width / columns;
            _cells = new CellClass[rows, columns];
            for (int row = 0; row < rows; row++)
                for (int column = 0; column < columns; column++)
                    _cells[row, column] = new CellClass(row + 1, column + 1);
        }

        /// <summary>Where in the document's text the table was put.</summary>
        internal int Position { get; }

        /// <summary>The columns' widths in points, at first the text column's width shared equally.</summary>
        internal float[] Widths { get; }

        /// <summary>The rows' heights in points; 0 while a row is as tall as its text.</summary>
        internal float[] Heights { get; }

        public Rows Rows => new RowsClass(Heights);
        public Columns Columns => new ColumnsClass(this);

        public string ID { get; set; } = "";

        public Range Range
        {
            get
            {
                object at = Position;
                return _document.Range(ref at, ref at);
            }
        }

        public Borders Borders { get; } = new BordersClass();

        /// <summary>Word's defaults: a little space left and right of the text, none above or below.</summary>
        public float LeftPadding { get; set; } = 5.4f;
        public float RightPadding { get; set; } = 5.4f;
        public float TopPadding { get; set; }
        public float BottomPadding { get; set; }

        public Cell Cell(int Row, int Column)
        {
            if (Row < 1 || Row > _cells.GetLength(0) || Column < 1 || Column > _cells.GetLength(1))
                throw new COMException("The requested member of the collection does not exist: cell " + Row + ", " + Column + ".");
            return _cells[Row - 1, Column - 1];
        }
    }
}
