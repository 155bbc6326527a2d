/*
 * Labels a price series from its series number, updating the label whenever the proxy reports a
 * new SeriesNumber.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.PriceChart
{
    public class PriceSeriesViewModel : SeriesViewModel
    {
        private readonly TransformedProperty<int, string> _IdLabel;

        public override string IdLabel => _IdLabel.Value;

        public PriceSeriesViewModel(IServiceProvider services, ChartProxy chart, PlotViewModel plot, SeriesProxy series)
            : base(services, chart, plot, series)
        {
            // SeriesNumberToLabel converts the int series number into the string that IdLabel
            // returns.
            _IdLabel = TransformProperty<int, string>(
                IdLabelPropertyName, _Series, SeriesNumberToLabel, SeriesProxy.SeriesNumberPropertyName);
        }
    }
}
