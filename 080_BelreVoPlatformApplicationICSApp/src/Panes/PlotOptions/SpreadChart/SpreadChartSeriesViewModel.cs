/*
 * View model for an ordinary spread chart series. Its IdLabel is derived from the series number,
 * and deleting or replacing the series is turned off.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.SpreadChart
{
    internal class SpreadChartSeriesViewModel : SeriesViewModel
    {
        private readonly TransformedProperty<int, String> _IdLabel;
        public override String IdLabel => _IdLabel.Value;

        public SpreadChartSeriesViewModel(IServiceProvider services, ChartProxy chart, PlotViewModel plot, SeriesProxy series)
            : base(services, chart, plot, series)
        {
            // Recomputes the label from the proxy's series number each time the proxy reports that
            // property as changed, using SeriesNumberToLabel for the int to string step.
            _IdLabel = TransformProperty<int, String>(IdLabelPropertyName, _Series, SeriesNumberToLabel, SeriesProxy.SeriesNumberPropertyName);
        }

        public override bool CanDelete => false;

        public override bool CanReplace => false;
    }
}
