// Stands in for Office (PowerPoint): a row of a table, and the class behind it.
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("6F2B8D4A-3E91-4C57-B0A6-9D1C7E5F3B28")]
    public interface Row
    {
        float Height { get; set; }
        CellRange Cells { get; }

        /// <summary>Removes the row; the rows below move up.</summary>
        void Delete();
    }

    public class RowClass : Row
    {
        private readonly TableClass _table;
        private readonly int _index;

        internal RowClass(TableClass table, int index)
        {
            _table = table;
            _index = index;
        }

        public float Height
        {
            get => _table.RowHeights[_index - 1];
            set => _table.RowHeights[_index - 1] = value;
        }

        public void Delete() => _table.Resize(true, _index, -1);

        public CellRange Cells => new CellRangeClass(Enumerable.Range(1, _table.ColumnCount).Select(c => (Cell)_table.Cell(_index, c)).ToArray());
    }
}
