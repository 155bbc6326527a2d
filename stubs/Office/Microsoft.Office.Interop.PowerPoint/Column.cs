// Stands in for Office (PowerPoint): a column of a table, and the class behind it.
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("B8D3F1A6-5C24-4E79-9A0E-2F6B4D8C1E53")]
    public interface Column
    {
        float Width { get; set; }
        CellRange Cells { get; }

        /// <summary>Removes the column; the columns to its right move left.</summary>
        void Delete();
    }

    public class ColumnClass : Column
    {
        private readonly TableClass _table;
        private readonly int _index;

        internal ColumnClass(TableClass table, int index)
        {
            _table = table;
            _index = index;
        }

        public float Width
        {
            get => _table.ColumnWidths[_index - 1];
            set => _table.ColumnWidths[_index - 1] = value;
        }

        public void Delete() => _table.Resize(false, _index, -1);

        public CellRange Cells => new CellRangeClass(Enumerable.Range(1, _table.RowCount).Select(r => (Cell)_table.Cell(r, _index)).ToArray());
    }
}
