using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.Panes.Detail.ChartUtilities;
using Xunit;

namespace BelreVo.TaskPane.Panes.Detail.Tests
{
    /// <summary>
    /// The detail pane's chart data grid: edits typed into its cells are buffered and written to the
    /// chart as one batch, grouped by column, when the buffer is flushed.
    /// </summary>
    public class ChartDataTests
    {
        [Fact]
        public void EditsAreWrittenAsOneBatchGroupedByColumn()
        {
            var batches = new List<BufferedChartCellChangedCollectionEventArgs>();
            var firer = new BufferedChartColumnWriteEventFirer((sender, e) => batches.Add((BufferedChartCellChangedCollectionEventArgs)e), 60000);

            firer.FireEvent(this, new BufferedChartCellChangedEventArgs("10", 2, 0));
            firer.FireEvent(this, EventArgs.Empty);
            firer.FireEvent(this, new BufferedChartCellChangedEventArgs("11", 5, 0));
            firer.FireEvent(this, new BufferedChartCellChangedEventArgs("12", 2, 1));
            Assert.Empty(batches);

            firer.FlushEvent();
            firer.FlushEvent();

            var batch = Assert.Single(batches);
            Assert.True(batch.ShouldDirtyUndo);
            Assert.Equal(new[] { 2, 5 }, batch.Cells.Cells.Keys.OrderBy(k => k));
            Assert.Equal(new[] { "10", "12" }, batch.Cells.Cells[2].Select(c => c.ProposedValue));
            Assert.Equal(new[] { 0, 1 }, batch.Cells.Cells[2].Select(c => c.RowIndex));
        }
    }
}
