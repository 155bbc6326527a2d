/*
 * Event arguments for one proposed chart cell edit, wrapping the value, column and row in an
 * immutable ChartDataGridCellChanged.
 */
using System;

namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    public class BufferedChartCellChangedEventArgs : EventArgs
    {
        private readonly ChartDataGridCellChanged _cell;

        public BufferedChartCellChangedEventArgs(string proposedValue, int columnIndex, int rowIndex)
        {
            // A null value is rejected up front, so Cell.ProposedValue is never null; note the
            // argument order is value, column, row.
            if (proposedValue == null)
                throw new ArgumentNullException("proposedValue");
            
            _cell = new ChartDataGridCellChanged(proposedValue, columnIndex, rowIndex);
        }

        public ChartDataGridCellChanged Cell
        {
            get { return _cell; }
        }
    }
}
