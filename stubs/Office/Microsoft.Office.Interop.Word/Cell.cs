// Stands in for Office (Word): a table cell and its text, and the class behind it.
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("1DEF28EC-141A-4EF4-9168-0B53BDEEABA6")]
    public interface Cell
    {
        /// <summary>The cell's text, read with the end-of-cell mark "\r\a".</summary>
        Range Range { get; }

        int RowIndex { get; }
        int ColumnIndex { get; }
    }

    public class CellClass : Cell
    {
        private readonly StringBuilder _text = new StringBuilder();
        private readonly TextFormat _format = new TextFormat();

        internal CellClass(int row, int column)
        {
            RowIndex = row;
            ColumnIndex = column;
        }

        public Range Range => new RangeClass(_text, "\r\a", 0, _text.Length + 2, null, _format);
        public int RowIndex { get; }
        public int ColumnIndex { get; }
    }
}
