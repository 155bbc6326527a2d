/*
 * Attaches chart_ChartEvent to the control's chart engine when constructed and detaches it in
 * Dispose, keeping only a weak reference to the control itself.
 */
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.WelleDor
{
    public partial class WelleDorBase
    {
        private partial class WeakWelleDorEvent
        {
            /// <summary>
            /// The engine holds this handler, and the handler holds the control only weakly.
            /// </summary>
            private _DWelleDorEvents_Event _chart;

            private WeakWelleDorEvent(WelleDorBase chartCtrl)
            {
                _chartCtrl = new System.WeakReference(chartCtrl);
                _chart = chartCtrl._chart;
                _chart.ChartEvent += chart_ChartEvent;
            }

            public void Dispose()
            {
                if (_chart != null)
                {
                    // Clearing _chart after unsubscribing makes later Dispose calls do nothing, so
                    // the handler is never removed twice.
                    _chart.ChartEvent -= chart_ChartEvent;
                    _chart = null;
                }
            }
        }
    }
}
