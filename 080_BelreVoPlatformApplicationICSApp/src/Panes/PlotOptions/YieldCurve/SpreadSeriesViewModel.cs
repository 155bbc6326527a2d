/*
 * Presents one series of the yield-curve spread plot, with a read-only spread-against date and a
 * numbered label. The date is bound to the series' start date. The label is derived from the
 * series number through the spread-series resource format. These series cannot be deleted or
 * replaced, and they are never groups.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class SpreadSeriesViewModel : SeriesViewModel
    {
        #region Private Types

        #endregion

        #region Private Data Members
        private readonly BoundProperty<ContextRelativeDate> _spreadAgainstDate;
        private readonly TransformedProperty<int, string> _IdLabel;

        #endregion

        #region Public Interface

        public ContextRelativeDate SpreadAgainstDate => _spreadAgainstDate.Value;

        #endregion

        #region Constructors

        public SpreadSeriesViewModel(IServiceProvider services, ChartProxy chart, PlotViewModel plot, SeriesProxy series) : 
            base(services, chart, plot, series)
        {
            // There is no setter, so the date changes only through the series itself.
            _spreadAgainstDate = BindProperty<ContextRelativeDate>(nameof(SpreadAgainstDate), series, nameof(series.StartDate));
            _IdLabel =
                TransformProperty<int, string>(IdLabelPropertyName, _Series, SeriesNumberToLabel,
                    SeriesProxy.SeriesNumberPropertyName);
        }
        #endregion

        #region Private Methods

        public override bool CanDelete => false;
        public override string IdLabel => _IdLabel.Value;

        public override bool CanReplace => false;
        public override bool IsGroup => false;

        /// <summary>
        /// The series number is the format's only argument.
        /// </summary>
        protected override string SeriesNumberToLabel(int seriesNumber)
        {
            return string.Format(PlotOptionsResources.YieldCurveSpreadSeriesIdLabelFormat, seriesNumber);
        }
        #endregion
    }
}
