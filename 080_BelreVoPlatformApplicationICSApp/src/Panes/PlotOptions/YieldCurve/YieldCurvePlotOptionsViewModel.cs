namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    using Core;
    using GalaSoft.MvvmLight.Command;
    using Model;
    using Model.Proxies;
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows.Input;
    using Utilities;

    /// <summary>
    /// This view model is responsible for providing the data for the plot
    /// options View
    /// </summary>
    public class YieldCurvePlotOptionsViewModel : PlotOptionsViewModel
    {
        #region Fields

        /// <summary>
        /// Backs the 'AddSpreadPlotCommand' property.
        /// </summary>
        /// <seealso cref="AddSpreadPlotCommand"/>
        private readonly RelayCommand _addSpreadPlotCommand;

        /// <summary>
        /// True only while no spread plot is listed and no add is in flight, so at most one spread
        /// plot is added at a time.
        /// </summary>
        private readonly ComputedProperty<bool> _canAddSpreadPlot;

        /// <summary>
        /// Set before the async add starts and cleared only when it completes, so a second click
        /// cannot start another add.
        /// </summary>
        private readonly ObservableProperty<bool> _addingSpreadPlot;
        #endregion

        #region Public properties

        private bool AddingSpreadPlot
        {
            get
            {
                return this._addingSpreadPlot.Value;
            }

            set
            {
                this._addingSpreadPlot.Value = value;
            }
        }

        public bool CanAddSpreadPlot
        {
            get
            {
                return this._canAddSpreadPlot.Value;
            }
        }

        public ICommand AddSpreadPlotCommand
        {
            get
            {
                return this._addSpreadPlotCommand;
            }
        }

        /// <summary>
        /// AddingSpreadPlot is cleared when the add task finishes, whether it succeeds, faults
        /// or is cancelled.
        /// </summary>
        private void AddSpreadPlotCommandHandler()
        {
            AddingSpreadPlot = true;
            // The task is started before the continuation is attached; the coordinator runs the
            // reset on the UI thread.
            var task = this.Chart.AddSpreadPlotAsync();
            this.Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(task, () => AddingSpreadPlot = false, TaskContinuationOptions.None);
        }

        /// <summary>
        /// The chart model that this view model represents
        /// </summary>
        public new YieldCurveChartProxy Chart
        {
            get
            {
                // The constructor only accepts a YieldCurveChartProxy, so this cast holds for the
                // base chart.
                return (YieldCurveChartProxy)base.Chart;
            }
        }

        #endregion
        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="services">A service provider</param>
        /// <param name="chart">A yield curve chart</param>
        /// <exception cref="ArgumentNullException"><paramref name="services"/>, or <paramref name="chart"/> is
        /// null.</exception>
        public YieldCurvePlotOptionsViewModel(IServiceProvider services, YieldCurveChartProxy chart) : 
            base(services, chart, new YieldCurveViewModelFactory(services, chart))
        {

            // The command itself has no CanExecute; views are expected to gate it through
            // CanAddSpreadPlot.
            _addSpreadPlotCommand = new RelayCommand(this.AddSpreadPlotCommandHandler);

            _addingSpreadPlot = CreateProperty("AddingSpreadPlot", false);
            // Recomputed when AddingSpreadPlot changes or the Plots collection changes, so a
            // spread plot appearing or being deleted re-enables or disables adding.
            _canAddSpreadPlot = ComputeProperty("CanAddSpreadPlot", () =>
            {
                return !Plots.Any(plot => plot is YieldCurveSpreadPlotViewModel) 
                    && AddingSpreadPlot == false;
            });
           
            // Without these dependencies CanAddSpreadPlot would keep its first computed value.
            _canAddSpreadPlot.AddDependency(this, "AddingSpreadPlot");
            _canAddSpreadPlot.AddCollectionDependency(this, PlotsPropertyName);

        }

        #endregion
        #region Factory

        /// <summary>
        /// A factory for creating and monitoring view models
        /// </summary>
        private class YieldCurveViewModelFactory : IPlotOptionsViewModelFactory
        {
            #region Fields

            /// <summary>
            /// The services used to create view models
            /// </summary>
            private readonly IServiceProvider _services;
            private readonly YieldCurveChartProxy _chart;

            #endregion

            #region Constructor

            /// <summary>
            /// Creates plot, series and options view models for a yield curve chart, choosing the
            /// type from the proxy type.
            /// </summary>
            public YieldCurveViewModelFactory(IServiceProvider services, YieldCurveChartProxy chart)
            {
                Contract.Requires(services != null);
                Contract.Requires(chart != null);
                // The overlay registers this factory as IPlotOptionsViewModelFactory so view
                // models built with these services resolve back to it.
                var overlayServices = new OverlayServiceProvider(services);
                overlayServices.Register<IPlotOptionsViewModelFactory>(this);
                this._services = overlayServices;
                this._chart = chart;
            }

            #endregion

            #region IViewModelFactory Members

            /// <see cref="IPlotOptionsViewModelFactory"/>
            public PlotViewModel CreatePlot(PlotOptionsViewModel plotOptions, PlotProxy plot)
            {
                //check if it's a spread plot and if so, create a spread plot options view model
                var spreadPlot = plot as SpreadPlotProxy;
                // Spread plots are checked first; their view model needs the yield curve options
                // view model, so plotOptions must be a YieldCurvePlotOptionsViewModel.
                if (spreadPlot != null)
                {
                    return new YieldCurveSpreadPlotViewModel(this._services, 
                        (YieldCurvePlotOptionsViewModel)plotOptions, 
                        spreadPlot);
                }
                else
                {
                    //check if it's a zoom plot and if so, create a zoom plot view model
                    var zoomPlot = plot as ZoomPlotProxy;
                    if (zoomPlot != null)
                    {
                        return new ZoomPlotViewModel(this._services, plotOptions, zoomPlot);
                    }
                    else //it's a standard curves plot
                    {
                        // Any plot that is neither spread nor zoom is treated as a curves plot.
                        return new CurvesPlotViewModel(this._services, (YieldCurvePlotOptionsViewModel)plotOptions, plot);
                    }
                }

            }

            /// <see cref="IPlotOptionsViewModelFactory"/>
            public SeriesViewModel CreateSeries(PlotViewModel plot, SeriesProxy series)
            {
                //check if the plot is a spread plot and if so, create a spread series view model
                var spreadPlot = plot as YieldCurveSpreadPlotViewModel;
                // Series under a spread plot get spread series view models; all others become
                // curve series.
                if (spreadPlot != null)
                {
                    return new SpreadSeriesViewModel(this._services, this._chart, spreadPlot, series);
                }

                return new CurveSeriesViewModel(this._chart, plot, series, this._services);

            }

            /// <see cref="IPlotOptionsViewModelFactory"/>
            public SeriesGroupViewModel CreateSeriesGroup(PlotViewModel plot, SeriesGroupProxy seriesGroup)
            {
                throw new NotImplementedException();
            }

            /// <summary>
            /// Returns null for anything but curve series, so spread series have no series options.
            /// </summary>
            public SeriesOptionsViewModel CreateSeriesOptions(SeriesViewModel series)
            {
                //only create options if it is a curve series
                if (series is CurveSeriesViewModel)
                {
                    return new SeriesOptionsViewModel(this._services, this._chart, series.Model);
                }

                return null;
            }

            /// <see cref="IPlotOptionsViewModelFactory"/>
            public SeriesGroupOptionsViewModel CreateSeriesGroupOptions(SeriesGroupProxy seriesGroup)
            {
                throw new NotImplementedException();
            }

            #endregion
        }

        #endregion //Factory
    }

}
