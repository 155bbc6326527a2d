// Stands in for Office (Excel): a note on a cell (Range.AddComment), kept by its worksheet, and the
// class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("BD97C9EF-6E1F-4E4D-B524-E0D843DC2D23")]
    public interface Comment
    {
        /// <summary>The user who wrote the note.</summary>
        string Author { get; }

        /// <summary>The cell the note is on.</summary>
        dynamic Parent { get; }

        /// <summary>The note's text; with Text given, it replaces the text (or, with Overwrite false,
        /// is inserted at Start) and the new text is returned.</summary>
        string Text([Optional] object Text, [Optional] object Start, [Optional] object Overwrite);

        void Delete();

        /// <summary>The note's box, a drawing object on the sheet.</summary>
        Shape Shape { get; }
    }

    public class CommentClass : Comment
    {
        internal readonly WorksheetClass Sheet;
        internal readonly int Row, Column;
        private string _text;

        internal CommentClass(WorksheetClass sheet, int row, int column, string text)
        {
            Sheet = sheet;
            Row = row;
            Column = column;
            _text = text ?? "";
            Author = sheet.Application.UserName;
        }

        public string Author { get; }
        private ShapeClass _shape;
        public Shape Shape => _shape ?? (_shape = new ShapeClass(0, "Comment " + Row + "," + Column, Microsoft.Office.Core.MsoShapeType.msoComment, (RangeClass)Parent, 108, 59.25f) { NoteFrame = new TextFrameClass(this) });
        public dynamic Parent => new RangeClass(Sheet, Row, Column, Row, Column);

        public string Text([Optional] object Text, [Optional] object Start, [Optional] object Overwrite)
        {
            if (A1.Given(Text) is object given)
            {
                string text = System.Convert.ToString(given);
                int start = System.Math.Max(1, System.Math.Min(A1.ToInt(Start, 1), _text.Length + 1));
                _text = A1.ToBool(Overwrite, true) ? _text.Substring(0, start - 1) + text : _text.Insert(start - 1, text);
            }
            return _text;
        }

        public void Delete()
        {
            Sheet.NoteList.Remove(this);
        }
    }
}
