// Stands in for Office (Excel): the notes of a worksheet, in order of their cells (row by row), and
// the class behind it.
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("BAC09336-35DE-45FC-AF19-3EB9E99E15C0")]
    public interface Comments : IEnumerable
    {
        int Count { get; }

        /// <summary>A note by its 1-based position.</summary>
        Comment Item(int Index);
    }

    public class CommentsClass : Comments
    {
        private readonly WorksheetClass _sheet;

        internal CommentsClass(WorksheetClass sheet)
        {
            _sheet = sheet;
        }

        private CommentClass[] Ordered => _sheet.NoteList.OrderBy(n => n.Row).ThenBy(n => n.Column).ToArray();

        public int Count => _sheet.NoteList.Count;

        public Comment Item(int Index)
        {
            var notes = Ordered;
            return Index >= 1 && Index <= notes.Length ? notes[Index - 1] : throw A1.Error("No note " + Index + ".");
        }

        public IEnumerator GetEnumerator() => Ordered.GetEnumerator();
    }
}
