/*
 * Collects single-cell edit events into one batch and raises that batch later as a single
 * collection event. FireEvent adds each valid cell to the pending batch and then hands the call to
 * the base BufferedEventFirer; FlushEvent, when the base timer is running, stops it, raises the
 * accumulated batch and starts an empty one.
 */
using System;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ChartUtilities
{
    public class BufferedChartColumnWriteEventFirer : BufferedEventFirer
    {
        private BufferedChartCellChangedCollectionEventArgs _eCells;

        public BufferedChartColumnWriteEventFirer(EventHandler eventHandler, int interval) : base(eventHandler, interval)
        {
            _eCells = new BufferedChartCellChangedCollectionEventArgs();
        }

        public override void FireEvent(object sender, EventArgs e)
        {
            BufferedChartCellChangedEventArgs eCell = e as BufferedChartCellChangedEventArgs;

            // Arguments of any other type are dropped here and never reach the base firer.
            if (eCell == null || eCell.Cell.ProposedValue == null)
                return;

            _eCells.Cells.AddCell(eCell.Cell);
            base.FireEvent(sender, e);
        }

        public override void FlushEvent()
        {
            try
            {
                if (IsTimerEnabled())
                {
                    StopTimer();
                    FireEvent(_eCells);
                    // A new args object replaces the one just raised, so listeners keep the batch
                    // they received and later edits start empty.
                    _eCells = new BufferedChartCellChangedCollectionEventArgs();
                }
            }
            catch (Exception e)
            {
                // Errors are logged, not rethrown; if raising the batch throws, the reset above is
                // skipped and the cells stay pending.
                TPLogger.Error(e);
            }
        }
    }
}
