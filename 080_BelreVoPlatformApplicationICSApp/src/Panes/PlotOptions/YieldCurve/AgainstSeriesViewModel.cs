/*
 * Lets the user pick which curve series a spread is measured against, and keeps that choice valid
 * as the chart's curves change. The selected number lives in an observable property, and setting
 * it sends a new AgainstSeries spread mode to the spread plot. The list of choices is computed
 * from the series numbers of the chart's curves plot. It is recomputed when that series collection
 * changes or when any series' number changes, and each recompute then checks the selected number
 * against the new list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class AgainstSeriesViewModel : SpreadModeViewModel
    {
        #region Private Types

        #endregion

        #region Private Data Members
        private readonly ObservableProperty<int> _seriesNumber;
        private readonly BoundCollectionProperty<SeriesProxy> _curveSeries;
        private readonly ComputedProperty<IEnumerable<int>> _seriesNumberOptions;
        private readonly SpreadPlotProxy _spreadPlot;
        #endregion

        #region Public Interface

        public int SeriesNumber
        {
            get => _seriesNumber.Value;
            // Every assignment sends a fresh spread mode built from the number to the plot, even
            // when the value is unchanged.
            set
            {
                _seriesNumber.Value = value;
                _spreadPlot.SetSpreadModeAsync(CreateSpreadMode());
            }
        }

        private IEnumerable<SeriesProxy> CurveSeries => _curveSeries.Value;
        public IEnumerable<int> SeriesNumberOptions => _seriesNumberOptions.Value;
        #endregion

        #region Constructors

        public AgainstSeriesViewModel(IServiceProvider services, int seriesNumber,
            YieldCurveChartProxy ycChartProxy, SpreadPlotProxy plot) : base(services, YieldCurveSpreadMode.AgainstSpecificSeries)
        {
            _spreadPlot = plot;

            _seriesNumber = CreateProperty(nameof(SeriesNumber), seriesNumber);

            _curveSeries = BindCollection<SeriesProxy>(nameof(CurveSeries),
                ycChartProxy.CurvesPlot, PlotProxy.SeriesPropertyName);

            _seriesNumberOptions = ComputeProperty(nameof(SeriesNumberOptions), () => CurveSeries.Select(curve => curve.SeriesNumber));

            _curveSeries.CollectionChanged += (_, __) =>
            {
                _seriesNumberOptions.Recompute();
            };

            // Renumbering a series changes the options without changing the collection, so item
            // changes need their own recompute.
            _curveSeries.RegisterItemPropertyChangedHandler(ICS_Series.SeriesNumberPropertyName, (_, __) =>
            {
                _seriesNumberOptions.Recompute();
            });

            _seriesNumberOptions.ValueChanged += OnSeriesCollectionChanged;
        }

        private void OnSeriesCollectionChanged(object sender, ValueChangedEventArgs<IEnumerable<int>> valueChangedEventArgs)
        {
            // The test compares the option count with the selected number. With options 1, 2, 3
            // and a selection of 5, 3 < 5, so the selection moves to the last option, 3. With no
            // options it becomes 0.
            if (SeriesNumberOptions.Count() < SeriesNumber)
            {
                SeriesNumber = SeriesNumberOptions.LastOrDefault();
            }

            OnPropertyChanged(nameof(SeriesNumber));
        }
        #endregion

        #region Private Methods
        public override SpreadMode CreateSpreadMode()
        {
            return new AgainstSeries(SeriesNumber);
        }
        #endregion
    }
}
