/*
 * An immutable record of one proposed text value for a chart grid cell at a column and row index.
 */
using System;

namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    public class ChartDataGridCellChanged
    {
        private readonly string _proposedValue;
        private readonly int _rowIndex;
        private readonly int _columnIndex;

        /// <summary>
        /// The column comes before the row in the parameters, while the fields store the row first.
        /// </summary>
        public ChartDataGridCellChanged(string proposedValue, int columnIndex, int rowIndex)
        {
            // A null value throws, so every instance has a non-null ProposedValue; the indices are
            // stored unchecked, so negative values pass through.
            if (proposedValue == null)
                throw new ArgumentNullException("proposedValue");
            
            _proposedValue = proposedValue;
            _rowIndex = rowIndex;
            _columnIndex = columnIndex;
        }

        public string ProposedValue
        {
            get { return _proposedValue; } 
        }

        public int RowIndex
        {
            get { return _rowIndex; }
        }

        public int ColumnIndex
        {
            get { return _columnIndex; }
        }
    }
}
