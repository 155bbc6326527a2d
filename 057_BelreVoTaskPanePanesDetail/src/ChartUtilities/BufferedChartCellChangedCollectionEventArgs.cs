/*
 * Event arguments that carry a batch of changed chart cells grouped by column, plus a boolean flag
 * that defaults to true.
 */
using System;

namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    public class BufferedChartCellChangedCollectionEventArgs : EventArgs
    {
        public ChartDataGridCellChangedDictionary Cells;
        public bool ShouldDirtyUndo = true;

        public BufferedChartCellChangedCollectionEventArgs()
        {
            Cells = new ChartDataGridCellChangedDictionary();
        }
    }
}
