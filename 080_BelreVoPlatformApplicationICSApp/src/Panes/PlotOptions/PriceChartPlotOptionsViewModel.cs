/*
 * Specialises the plot options pane for price charts. It gives the base pane a private factory
 * that chooses concrete plot, series and series-group view models by proxy type, binds the chart's
 * chart-type behaviour, and exposes a comparison-identifier parameter built over the chart. The
 * factory registers itself in an overlay service provider and passes that provider to every view
 * model it creates, so they can resolve the same factory as IPlotOptionsViewModelFactory.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public class PriceChartPlotOptionsViewModel : PlotOptionsViewModel
    {
        public const string ComparisonIdentifierParameterPropertyName = "ComparisonIdentifierParameter";
        private readonly ObservableProperty<ComparisonIdentifierParameterViewModel> _comparisonIdentifierParameter;
        
        /// <summary>
        /// Bound to the chart's ChartTypeBehavior as a ChartBehavior, unlike PlotViewModel, which
        /// binds the plot's property of the same name as a PlotBehavior.
        /// </summary>
        private readonly BoundProperty< ChartBehavior > _chartTypeOptions;
        
        /// <summary>
        /// The factory is built in the base call from services and the chart only, before this
        /// constructor's body runs.
        /// </summary>
        public PriceChartPlotOptionsViewModel(IServiceProvider services, PriceChartProxy chart)
            : base(services, chart, new ViewModelFactory(services, chart))
        {
            _chartTypeOptions = BindProperty<ChartBehavior>("ChartTypeBehavior", chart);
            // The parameter view model receives the outer services, not the factory's overlay
            // provider.
            _comparisonIdentifierParameter =
                CreateProperty(ComparisonIdentifierParameterPropertyName,
                    new ComparisonIdentifierParameterViewModel(services, new ComparisonIdentifierParameter(chart)));
        }

        /// <summary>
        /// The constructor passes a PriceChartProxy to the base, so this cast expects the base to
        /// hand that chart back.
        /// </summary>
        public PriceChartProxy Chart => (PriceChartProxy)base.Chart;

        /// <summary>
        /// Gets the parameter that controls where the title's comparison identifier is shown on the plot.
        /// </summary>
        public ComparisonIdentifierParameterViewModel ComparisonIdentifierParameter => _comparisonIdentifierParameter.Value;
        
        public ChartBehavior ChartTypeBehavior => _chartTypeOptions.Value;
        
        /// <summary>
        /// Implements <see cref="IPlotOptionsViewModelFactory"/> for the containing chart.
        /// </summary>
        private class ViewModelFactory : IPlotOptionsViewModelFactory
        {
            private readonly IServiceProvider _Services;
            private readonly PriceChartProxy _Chart;

            /// <summary>
            /// The overlay adds this factory as IPlotOptionsViewModelFactory on top of the given
            /// services; every view model created below receives the overlay, not the original
            /// provider.
            /// </summary>
            public ViewModelFactory(IServiceProvider services, PriceChartProxy chart)
            {
                var overlay = new OverlayServiceProvider(services);
                overlay.Register<IPlotOptionsViewModelFactory>(this);

                _Services = overlay;
                _Chart = chart;
            }

            /// <returns>
            /// Returns a <see cref="PlotViewModel"/> representing the given <see cref="PlotProxy"/>.
            /// </returns>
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
                
                // A ZoomPlotProxy gets a ZoomPlotViewModel; any other plot, including a derived
                // proxy type not tested here, falls through to PriceChartPlotViewModel.
                var zoomPlot = plot as ZoomPlotProxy;

                if (zoomPlot != null)
                {
                    return new ZoomPlotViewModel(_Services, plotOptions, zoomPlot);
                }
                return new PriceChart.PriceChartPlotViewModel(_Services, plotOptions, plot);
            }

            /// <returns>
            /// Returns a <see cref="SeriesViewModel"/> representing the given <see cref="SeriesProxy"/>.
            /// </returns>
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

                // Only ValuationLineSeriesProxy gets its own view model; every other series type
                // is shown as a PriceSeriesViewModel.
                var valuationSeries = series as ValuationLineSeriesProxy;

                if (valuationSeries != null)
                {
                    return new ValuationLineSeriesViewModel(_Services, _Chart, plot, valuationSeries);
                }
                return new PriceChart.PriceSeriesViewModel( _Services, _Chart, plot, series );
            }
            
            /// <returns>
            /// Returns a <see cref="SeriesGroupViewModel"/> representing the given <see cref="SeriesGroupProxy"/>.
            /// </returns>
            public SeriesGroupViewModel CreateSeriesGroup( PlotViewModel plot, SeriesGroupProxy seriesGroup )
            {
                if (plot == null)
                {
                    throw new ArgumentNullException("plot");
                }

                if (seriesGroup == null)
                {
                    throw new ArgumentNullException("seriesGroup");
                }
                
                // Groups have one view model type regardless of proxy type, bound to the same
                // chart as the series.
                return new SeriesGroupViewModel( _Services, _Chart, plot, seriesGroup );
            }

            /// <returns>
            /// Returns a <see cref="SeriesOptionsViewModel"/> for the given <see cref="SeriesViewModel"/>.
            /// </returns>
            public SeriesOptionsViewModel CreateSeriesOptions(SeriesViewModel series)
            {
                if (series == null)
                {
                    throw new ArgumentNullException( "series" );
                }

                // Options are built from the series view model's Model proxy, so the options edit
                // the underlying series rather than the view model.
                return new SeriesOptionsViewModel( _Services, _Chart, series.Model );
            }

            /// <returns>
            /// Returns a <see cref="SeriesGroupOptionsViewModel"/> for the given <see cref="SeriesGroupProxy"/>.
            /// </returns>
            public SeriesGroupOptionsViewModel CreateSeriesGroupOptions( SeriesGroupProxy seriesGroup )
            {
                if (seriesGroup == null)
                {
                    throw new ArgumentNullException( "seriesGroup" );
                }
                
                return new SeriesGroupOptionsViewModel( _Services, _Chart, seriesGroup );
            }
        }
    }
}
