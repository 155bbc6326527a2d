/*
 * Builds the plot options pane for a spread chart and holds its spread option choice. The nested
 * factory decides which plot, series, group and options view models are made for the chart's
 * proxies. A zoom plot or a valuation line series gets its own dedicated view model, and every
 * other proxy gets a spread chart or generic one. The outer view model offers a fixed list of two
 * spread options and starts the selection from the chart's current option. Each later selection is
 * sent back to the chart. It also allows adding a plot only while the chart has exactly one plot,
 * and re-checks this whenever the chart's plot collection changes.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Specialized;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Spread chart specific plot option view model
    /// </summary>
    public class SpreadChartPlotOptionsViewModel : PlotOptionsViewModel
    {
        /// <summary>
        /// Spread chart specific view model factory
        /// </summary>
        private class ViewModelFactory : IPlotOptionsViewModelFactory
        {
            /// <summary>
            /// Service provider handed to every view model this factory creates; it wraps the
            /// caller's provider with this factory registered in it.
            /// </summary>
            private readonly IServiceProvider _Services;
            private readonly SpreadChartProxy _Chart;

            public ViewModelFactory(IServiceProvider services, SpreadChartProxy chart)
            {
                // Registering the factory under IPlotOptionsViewModelFactory means view models
                // built from _Services that look up that interface get this spread chart factory
                // rather than a general one.
                OverlayServiceProvider spreadServices = new OverlayServiceProvider(services);
                spreadServices.Register<IPlotOptionsViewModelFactory>(this);
                _Services = spreadServices;
                _Chart = chart;
            }

            public PlotViewModel CreatePlot(PlotOptionsViewModel plotOptions, PlotProxy plot)
            {
                if (plotOptions == null)
                {
                    throw new ArgumentNullException("plotOptions");
                }

                if (plot == null)
                {
                    throw new ArgumentNullException("plot");
                }

                // Zoom plots are checked first so they get their own view model; any other plot
                // proxy becomes a SpreadChartPlotViewModel, which cannot be deleted or take new
                // series.
                if (plot is ZoomPlotProxy)
                {
                    return new ZoomPlotViewModel(_Services, plotOptions, (ZoomPlotProxy)plot);
                }

                return new SpreadChartPlotViewModel(_Services, plotOptions, plot);
            }

            public SeriesViewModel CreateSeries(PlotViewModel plot, SeriesProxy series)
            {
                if (plot == null)
                {
                    throw new ArgumentNullException("plot");
                }

                if (series == null)
                {
                    throw new ArgumentNullException("series");
                }

                // Valuation lines need the typed proxy for their denominator and line position
                // properties, so they are split off here; all other series use the spread chart
                // series view model.
                if (series is ValuationLineSeriesProxy)
                {
                    return new ValuationLineSeriesViewModel(_Services, _Chart, plot, (ValuationLineSeriesProxy)series);
                }
                return new SpreadChart.SpreadChartSeriesViewModel(_Services, _Chart, plot, series);
            }

            public SeriesGroupViewModel CreateSeriesGroup(PlotViewModel plot, SeriesGroupProxy seriesGroup)
            {
                if (plot == null)
                {
                    throw new ArgumentNullException("plot");
                }

                if (seriesGroup == null)
                {
                    throw new ArgumentNullException("seriesGroup");
                }

                return new SeriesGroupViewModel(_Services, _Chart, plot, seriesGroup);
            }

            public SeriesOptionsViewModel CreateSeriesOptions(SeriesViewModel series)
            {
                if (series == null)
                {
                    throw new ArgumentNullException("series");
                }

                // The options view model is built from the series' Model proxy and not from the
                // series view model, and it turns advanced options off.
                return new SpreadChartSeriesOptionsViewModel(_Services, _Chart, series.Model);
            }

            public SeriesGroupOptionsViewModel CreateSeriesGroupOptions(SeriesGroupProxy seriesGroup)
            {
                if (seriesGroup == null)
                {
                    throw new ArgumentNullException("seriesGroup");
                }

                return new SeriesGroupOptionsViewModel(_Services, _Chart, seriesGroup);
            }
        }

        /// <summary>
        /// Name of the <see cref="SpreadOptions"/> Property.
        /// </summary>
        public const String SpreadOptionsPropertyName = "SpreadOptions";

        /// <summary>
        /// Name of the <see cref="SelectedSpreadOption"/> Property.
        /// </summary>
        public const String SelectedSpreadOptionPropertyName = "SelectedSpreadOption";

        /// <summary>
        /// Backing store for the <see cref="SpreadOptions"/> property.
        /// </summary>
        private readonly ObservableCollectionProperty<SpreadOption> _SpreadOptions;

        /// <summary>
        /// Backing store for the <see cref="SelectedSpreadOption"/> property.
        /// </summary>
        private readonly ObservableProperty<SpreadOption> _SelectedSpreadOption;

        /// <summary>
        /// The constructor only accepts a SpreadChartProxy and passes it to the base, which is what
        /// this cast depends on.
        /// </summary>
        public new SpreadChartProxy Chart => (SpreadChartProxy)base.Chart;
        public NotifyingReadOnlyObservableCollection<SpreadOption> SpreadOptions => _SpreadOptions.Value;
        public SpreadOption SelectedSpreadOption { get => _SelectedSpreadOption.Value; set => _SelectedSpreadOption.Value = value; }

        /// <summary>
        /// Constructor
        /// </summary>
        public SpreadChartPlotOptionsViewModel(IServiceProvider services, SpreadChartProxy chart)
            : base(services, chart, new ViewModelFactory(services, chart))
        {
            // Initialize properties
            _SpreadOptions = CreateCollection<SpreadOption>(SpreadOptionsPropertyName);
            _SelectedSpreadOption = CreateProperty<SpreadOption>(SelectedSpreadOptionPropertyName);

            // The choices are fixed to these two values regardless of the chart; the selection
            // itself is filled in later by Initialize.
            _SpreadOptions.Reset(new SpreadOption[] { SpreadOption.YieldMaturity, SpreadOption.YieldWorst });
            // Attached after both properties exist, so any later change to the selection is
            // forwarded to the chart, including the assignment made in Initialize.
            _SelectedSpreadOption.ValueChanged += OnSelectedSpreadOptionChanged;
        }

        protected override void Initialize()
        {
            // Runs the base set-up before Chart.PlotProxies and Chart.SpreadOption are read here.
            base.Initialize();

            // Adding a plot is only allowed if there is only one plot
            CanAddPlot = Chart.PlotProxies.Count == 1;

            // Brings the selection in line with the chart's stored option so the pane opens
            // showing it.
            SelectedSpreadOption = Chart.SpreadOption;

            // The weak wrapper keeps this subscription from holding the view model alive through
            // the chart's plot collection. Any add or remove re-runs the one-plot check.
            Chart.PlotProxies.CollectionChanged += WeakEventHandler.Wrap(this, OnPlotsChanged);
        }

        private void OnPlotsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // For example, one plot gives true; after a second plot is added the count is 2 and
            // this gives false; removing it again gives true. Zero plots also gives false.
            CanAddPlot = Chart.PlotProxies.Count == 1;
        }

        private void OnSelectedSpreadOptionChanged(object sender, ValueChangedEventArgs<SpreadOption> e)
        {
            // Sends the new option to the chart proxy; the proxy, not this view model, applies it
            // to the chart.
            Chart.SetSpreadOptionAsync(e.NewValue);
        }
    }
}
