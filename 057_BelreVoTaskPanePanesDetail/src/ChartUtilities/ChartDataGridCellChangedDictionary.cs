/*
 * Groups changed cells by column index, keeping each column's cells in the order they were added.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    public class ChartDataGridCellChangedDictionary
    {
        private Dictionary<Int32, List<ChartDataGridCellChanged>> _cells;

        public ChartDataGridCellChangedDictionary()
        {
            _cells = new Dictionary<int, List<ChartDataGridCellChanged>>();
        }

        public void AddCell(ChartDataGridCellChanged cell)
        {
            // Null cells are ignored silently rather than throwing.
            if (cell == null || cell.ProposedValue == null)
                return;

            List<ChartDataGridCellChanged> yColumn;
            // Example: adding (column 2, row 0), (2, 5), then (3, 1) gives keys 2 and 3, with
            // column 2 holding both its cells in order; a repeated cell is appended again, not
            // replaced.
            if(_cells.TryGetValue(cell.ColumnIndex, out yColumn))
            {
                yColumn.Add(cell);
            }
            else
            {
                yColumn = new List<ChartDataGridCellChanged> { cell };
                _cells.Add(cell.ColumnIndex, yColumn);
            }
        }

        /// <summary>
        /// The live dictionary is returned, so callers can change it directly.
        /// </summary>
        public Dictionary<Int32, List<ChartDataGridCellChanged>> Cells
        {
            get { return _cells; }
        }
    }
}
