/*
 * Drives the plot-options pane for one price-chart plot, keeping the list of data modes, the
 * selected mode and the delete and add-series flags in step with the plot proxy. The constructor
 * derives the flags from the plot's chart-type behavior, builds a filtered view over the data-mode
 * entries and seeds the selection from the plot's current data mode. Handlers on the proxy refresh
 * that view and re-apply the selection when benchmarks, the data mode or the plot number change.
 * Any change of selection, whether made by the user or pushed from the plot, ends in a call to
 * ApplyAsync on the selected entry.
 */
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.PriceChart
{
    public sealed class PriceChartPlotViewModel : PlotViewModel
    {
        #region Properties

        public const string DataModesPropertyName = "DataModes";
        public const string DataModesViewPropertyName = "DataModesView";
        public const string SelectedDataModePropertyName = "SelectedDataMode";
        public const string SupportsDataModePropertyName = "SupportsDataMode";
        public const string CanDeletePropertyName = "CanDelete";
        public const string CanAddSeriesPropertyName = "CanAddSeries";
        public const string RelativeIdentifierParameterPropertyName = "RelativeIdentifierParameter";

        public IEnumerable<DataModeViewModel> DataModes => _DataModes.Value;
        public ICollectionView DataModesView => _DataModesView.Value;
        /// <summary>
        /// Null assignments are dropped, so once the constructor has seeded it the selection always
        /// holds an entry from DataModes.
        /// </summary>
        public DataModeViewModel SelectedDataMode { get => _SelectedDataMode.Value; set { if (value == null) return; _SelectedDataMode.Value = value; } }

        public bool SupportsDataMode => _SupportsDataMode.Value;
  
        public override bool CanDelete => _CanDelete.Value;
        public override bool CanAddSeries => _CanAddSeries.Value;
        public RelativeIdentifierParameterViewModel RelativeIdentifierParameter
            => _RelativeIdentifierParameter.Value;

        private readonly ObservableCollectionProperty<DataModeViewModel> _DataModes;
        private readonly ObservableProperty<ICollectionView> _DataModesView;
        private readonly ObservableProperty<DataModeViewModel> _SelectedDataMode;

        private readonly TransformedProperty<PlotBehavior, bool> _SupportsDataMode;

        private readonly TransformedProperty<PlotBehavior, bool> _CanDelete;
        private readonly TransformedProperty<PlotBehavior, bool> _CanAddSeries;

        private readonly ObservableProperty<RelativeIdentifierParameterViewModel> _RelativeIdentifierParameter;

        #endregion Properties

        #region Constructors

        public PriceChartPlotViewModel(IServiceProvider services, PlotOptionsViewModel parent, PlotProxy plot)
            : base(services, parent, plot)
        {
            // Each of these three flags is recomputed from the ChartTypeBehavior property of the
            // plot proxy whenever that property changes.
            _SupportsDataMode = TransformProperty<PlotBehavior, bool>(
                SupportsDataModePropertyName, _Plot, nameof(PlotProxy.ChartTypeBehavior),
                pb => pb.CanChangeDataMode);

            _CanDelete = TransformProperty<PlotBehavior, bool>(
                CanDeletePropertyName, _Plot, nameof(PlotProxy.ChartTypeBehavior),
                pb => pb.CanBeRemoved);

            _CanAddSeries = TransformProperty<PlotBehavior, bool>(
                CanAddSeriesPropertyName, _Plot, nameof(PlotProxy.ChartTypeBehavior),
                pb => pb.CanAddSeries);

            // The base delete command's enabled state follows CanDelete, so any bound button
            // updates as soon as the behavior changes.
            _CanDelete.ValueChanged += (s, e) => _DeleteCommand.Value.RaiseCanExecuteChanged();

            //initialize the data mode views
            _DataModes = CreateCollection(DataModesPropertyName, CreateDataModes());
            // The view wraps the same collection instance, so the filter below only hides entries
            // and never copies or reorders them.
            ICollectionView view = new ListCollectionView(_DataModes.Value);
            // The rules are checked in order, for example on plot 1 a ChartDefault entry that is
            // not the plot's current mode fails the second rule and is hidden, while on plot 2 it
            // is shown.
            view.Filter = o =>
                {
                    DataModeViewModel dvm = o as DataModeViewModel;
                    if (dvm == null) return false;

                    //always include the selected option (no matter what)
                    if (dvm.ModeType == _Plot.DataMode.DataModeSelection) return true;

                    //never show the overlay option for the first plot
                    if (dvm.ModeType == PlotDataModeOptions.ChartDefault) return _Plot.PlotNumber != 1;

                    //only show options if they are supported
                    return ChartTypeBehavior == null || ChartTypeBehavior.SupportedDataModes.Contains(dvm.ModeType);
                };
            _DataModesView = CreateProperty(DataModesViewPropertyName, view);

            //initialize the selected data mode
            _SelectedDataMode = CreateProperty(SelectedDataModePropertyName, GetViewModel(_Plot.DataMode));
            // This is subscribed after the initial value is set, so building the view model does
            // not itself apply a data mode.
            _SelectedDataMode.ValueChanged += (s, e) => ApplyDataModeAsync();

            // A change of chart type can change SupportedDataModes, which the filter reads, so the
            // view is filtered again.
            _chartTypeOptions.ValueChanged += (s, e) => DataModesView.Refresh();

            var rel = new RelativeIdentifierParameterViewModel(Services, new RelativeIdentifierParameter(plot), parent.Chart);
            _RelativeIdentifierParameter = CreateProperty(RelativeIdentifierParameterPropertyName, rel);
            _Plot.RelativeBenchmarks.CollectionChanged += WeakEventHandler.Wrap(this, OnPlotBenchmarksChanged);
            _Plot.DataModeChanged += WeakEventHandler.Wrap<ValueChangedEventArgs<PlotDataModeInfo>>(this, OnPlotDataModeChanged);
            _Plot.PlotNumberChanged += WeakEventHandler.Wrap<ValueChangedEventArgs<int>>(this, OnPlotNumberChanged);
        }

        /// <summary>
        /// Copies the plot's current relative benchmarks onto the selected entry and then
        /// re-applies it, so the selection carries the new comparison set.
        /// </summary>
        private void OnPlotBenchmarksChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            SelectedDataMode.RelativeBenchmarkIdentifiers = BenchmarkIdentifierCollection.From(_Plot.RelativeBenchmarks);
            ApplyDataModeAsync();
        }

        private void OnPlotNumberChanged(object sender, ValueChangedEventArgs<int> e)
        {
            // Update data mode selection Overlay/Regular since overlayabilty changes
            DataModesView.Refresh();
        }

        /// <summary>
        /// Each entry wraps the same plot and differs only in its mode type, and the entries are
        /// enumerated once into the collection created in the constructor.
        /// </summary>
        private IEnumerable<DataModeViewModel> CreateDataModes()
        {
            yield return new DataModeViewModel(Services, _Plot, PlotDataModeOptions.ChartDefault);
            yield return new DataModeViewModel(Services, _Plot, PlotDataModeOptions.ChartDefault);
            yield return new DataModeViewModel(Services, _Plot, PlotDataModeOptions.Absolute);
            yield return new DataModeViewModel(Services, _Plot, PlotDataModeOptions.Relative);
            yield return new DataModeViewModel(Services, _Plot, PlotDataModeOptions.Relative);
        }

        /// <summary>
        /// Resolved through the service provider on every read, picking the comparison menu by its
        /// registered name.
        /// </summary>
        public BenchmarkMenu RelativeBenchmarkMenu
            => Services.GetService<IStaticResourceManager>()
                        .BenchmarkMenus.Menus[BenchmarkMenus.BenchmarkMenuNames[BenchmarkMenus.BenchmarkMenuType.Comparison]];

        #endregion Constructors

        #region Events
        /// <summary>
        /// The view is refreshed first so the new mode passes the filter's rule that always shows
        /// the plot's selected mode, and the custom ticker is copied onto the entry before it
        /// becomes the selection that the ValueChanged handler applies.
        /// </summary>
        private void OnPlotDataModeChanged(object sender, ValueChangedEventArgs<PlotDataModeInfo> e)
        {
            DataModesView.Refresh();
            var viewModel = GetViewModel(e.NewValue);
            viewModel.ResolvedRelID = e.NewValue.RelativeInfo.CustomTicker;

            SelectedDataMode = viewModel;
        }
        /// <summary>
        /// Returns the first entry whose ModeType matches the plot's selection and throws
        /// InvalidOperationException when none does.
        /// </summary>
        private DataModeViewModel GetViewModel(PlotDataModeInfo dataMode)
        {
            var vm = DataModes.FirstOrDefault(d => d.ModeType == dataMode.DataModeSelection);
            if (vm == null)
                throw new InvalidOperationException("Unexpected data mode: " + dataMode.DataModeSelection);

            return vm;
        }
        #endregion Events

        /// <summary>
        /// Starts ApplyAsync on the current selection and returns without waiting for it to finish.
        /// </summary>
        private void ApplyDataModeAsync()
        {
            SelectedDataMode.ApplyAsync();
        }
    }
}
