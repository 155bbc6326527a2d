/*
 * Keeps a view-model list of one plot's series and series groups for the plot options pane. The
 * constructor subscribes to the plot proxy's Series and SeriesGroups collection events and applies
 * them to Items, and ItemsView is a sorted, filtered view over Items that hides series belonging
 * to a group. The plot's chart-type behaviour is bound from the proxy and pushed into the
 * add-series widget on every change and once after its first load succeeds. Deleting a plot is
 * passed to the parent options view model, and subclasses decide through CanDelete and
 * CanAddSeries what is allowed.
 */
using BelreVo.Platform.Application.ICS.Application.AddSeriesWidget;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    public abstract class PlotViewModel : PlotOptionsElementViewModel
    {
        /// <summary>
        /// Names under which the matching properties are created in the constructor; each must
        /// equal its public property name for views that bind by name.
        /// </summary>
        public const string AddSeriesWidgetPropertyName = "AddSeriesWidget";
        public const string PlotIdLabelPropertyName = "PlotIdLabel";
        public const string ItemsPropertyName = "Items";
        public const string ItemsViewPropertyName = "ItemsView";
        public const string DeleteCommandPropertyName = "DeleteCommand";
        public const string IsAddingSeriesPropertyName = "IsAddingSeries";

        public const string LocalExchangePropertyName = "LocalExchange";
        /// <summary>
        /// Owning options pane, which supplies the chart for the add-series widget and carries out
        /// deletion of this plot.
        /// </summary>
        private readonly PlotOptionsViewModel _Parent;
        protected readonly PlotProxy _Plot;
        private readonly ObservableProperty<AddSeriesWidgetViewModel> _AddSeriesWidget;
        private readonly TransformedProperty<int, string> _PlotIdLabel;
        private readonly ObservableCollectionProperty<SeriesBaseViewModel> _Items;
        private readonly ObservableProperty<ICollectionView> _ItemsView;
        private readonly ObservableProperty<bool> _IsAddingSeries;

        protected readonly ObservableProperty<RelayCommand> _DeleteCommand;
        
        protected readonly BoundProperty< PlotBehavior > _chartTypeOptions;
        private readonly BoundProperty< bool > _isHidden;

        public PlotViewModel( IServiceProvider services, PlotOptionsViewModel parent, PlotProxy plot )
            : base( services )
        {
            // Both arguments are checked before any field is set or any handler is attached, so a
            // failed construction leaves nothing subscribed to the plot.
            if ( parent == null )
            {
                throw new ArgumentNullException( "parent" );
            }

            if ( plot == null )
            {
                throw new ArgumentNullException( "plot" );
            }

            _Parent = parent;
            _Plot = plot;

            var addSeriesWidget = new AddSeriesWidgetViewModel(Services, _Parent.Chart, _Plot);
            _AddSeriesWidget = CreateProperty(AddSeriesWidgetPropertyName, addSeriesWidget);
            _IsAddingSeries = CreateProperty(IsAddingSeriesPropertyName, false);

            // PlotIdLabel is derived from the proxy's PlotNumber through PlotNumberToIdLabel, with
            // PlotNumber named as the source property to follow.
            _PlotIdLabel = TransformProperty< int, string >( 
                PlotIdLabelPropertyName, 
                _Plot, 
                PlotNumberToIdLabel, 
                PlotProxy.PlotNumberPropertyName );

            _Items = CreateCollection<SeriesBaseViewModel>( ItemsPropertyName );

            // Filter any series that are part of a series group.
            var itemsView = new ListCollectionView( _Items.Value )
            {
                SortDescriptions =
                {
                    new SortDescription( "Ordinal", ListSortDirection.Ascending )
                },
                Filter = o =>
                {
                    // Items that are not SeriesViewModel, such as group view models, always pass;
                    // a series passes only while its SeriesGroup is null, so grouped series appear
                    // under their group instead of at top level.
                    return !( o is SeriesViewModel series ) || series.SeriesGroup == null;
                }
            };
            _ItemsView = CreateProperty<ICollectionView>(ItemsViewPropertyName, itemsView);
            
            // DeletePlotAsync is started without awaiting its task, and whether the command is
            // enabled follows the subclass's CanDelete.
            var deleteCommand = new RelayCommand( () => _Parent.DeletePlotAsync(_Plot), 
                                                  () => CanDelete );
            _DeleteCommand = CreateProperty(DeleteCommandPropertyName, deleteCommand);

            _chartTypeOptions = BindProperty<PlotBehavior>( "ChartTypeBehavior", plot );
            // A ListCollectionView applies its sort and filter when items are added or when it is
            // refreshed, not when an item property changes, so a changed Ordinal or SeriesGroup
            // forces a Refresh to re-sort and re-filter.
            _Items.RegisterItemPropertyChangedHandler( "Ordinal", ( s, e ) => ItemsView.Refresh() );
            _Items.RegisterItemPropertyChangedHandler( "SeriesGroup", ( s, e ) => ItemsView.Refresh() );
            
            // Only the plot's collection events are handled here; changes to a series'
            // IsPlotEnumerable after it is added do not pass through these handlers.
            _Plot.Series.CollectionChanged += 
                WeakEventHandler.Wrap(this, new NotifyCollectionChangedEventHandler(OnSeriesChanged));
            _Plot.SeriesGroups.CollectionChanged +=
                WeakEventHandler.Wrap(this, new NotifyCollectionChangedEventHandler(OnSeriesGroupsChanged));
            _isHidden = BindProperty<bool>( "IsHidden", _Plot );
            _chartTypeOptions.ValueChanged += ( _, __ ) => OnChartTypeOptionsChange();
            
            // Runs OnChartTypeOptionsChange once the bound behaviour has finished its first load,
            // only if that task ran to completion; a faulted or cancelled load skips this call.
            Services.GetServiceOrThrow<ICoordinator>().ContinueOnUI( _chartTypeOptions.EnsureInitializedAsync(),
                                                                     OnChartTypeOptionsChange, 
                                                                     TaskContinuationOptions.OnlyOnRanToCompletion );

            // Runs after every handler is attached, so Items starts from the plot's current
            // contents and later collection events update it from there.
            RebuildItems();
        }
        
        public PlotProxy Model => _Plot;

        /// <summary>
        /// Gets whether or not the plot can be deleted.
        /// </summary>
        public abstract bool CanDelete { get; }

        /// <summary>
        /// Gets whether or not the plot can accept a new series.
        /// </summary>
        public abstract bool CanAddSeries { get; }

        /// <summary>
        /// Gets the identifier that will be shown on the plot tab.
        /// </summary>
        public virtual string PlotIdLabel => _PlotIdLabel.Value;

        /// <summary>
        /// Gets whether or not the plot is hidden.
        /// </summary>
        public bool IsHidden => _isHidden.Value;

        /// <summary>
        /// Gets the series in the plot.
        /// </summary>
        public NotifyingReadOnlyObservableCollection<SeriesBaseViewModel> Items => _Items.Value;
        
        public PlotBehavior ChartTypeBehavior => _chartTypeOptions.Value;

        public ICollectionView ItemsView => _ItemsView.Value;

        /// <summary>
        /// Gets the command that deletes the plot.
        /// </summary>
        public ICommand DeleteCommand => _DeleteCommand.Value;

        /// <summary>
        /// Gets the widget for adding series.
        /// </summary>
        public AddSeriesWidgetViewModel AddSeriesWidget => _AddSeriesWidget.Value;

        /// <summary>
        /// Gets or sets a value indicating whether or not series are currently being added.
        /// </summary>
        public bool IsAddingSeries
        {
            get { return _IsAddingSeries.Value; }
            set { _IsAddingSeries.Value = value; }
        }

        /// <summary>
        /// Returns the primary application window's HWND, so that relevant classes can be properly parented
        /// to the widget host.
        /// </summary>
        public IntPtr ParentHwnd => Services.GetServiceOrThrow<IApplicationWindow>().Handle;

        /// <summary>
        /// Dereferences ChartTypeBehavior, so it must run only once the bound behaviour has a
        /// value, which is why the first call waits for EnsureInitializedAsync.
        /// </summary>
        private void OnChartTypeOptionsChange()
        {
            AddSeriesWidget.SeriesBrowserVM.SeriesSubset = ChartTypeBehavior.SupportedSeries;
            AddSeriesWidget.CanUseSeriesLookup = ChartTypeBehavior.SupportedSeries.CanUseSeriesLookup;
        }

        /// <summary>
        /// Passes per-item handlers for added and removed series, with RebuildItems as the third
        /// handler for changes not split into items.
        /// </summary>
        private void OnSeriesChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            e.Handle<SeriesProxy>( added =>
            {
                // Applies the same IsPlotEnumerable test as RebuildItems so incremental updates
                // and full rebuilds produce the same set.
                if ( added.IsPlotEnumerable )
                {
                    _Items.Add(ViewModelFactory.CreateSeries(this, added));
                }
            },
            removed =>
            {
                // Removal matches view models by their Model against the removed proxy and does
                // not check IsPlotEnumerable.
                _Items.RemoveWhere( vm => vm.Model == removed );
            },
            RebuildItems );
        }

        private void OnSeriesGroupsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            e.Handle<SeriesGroupProxy>( added => _Items.Add(ViewModelFactory.CreateSeriesGroup(this, added)),
                                        removed => _Items.RemoveWhere( vm => vm.Model == removed ),
                                        RebuildItems );
        }

        /// <summary>
        /// Replaces Items with one view model per plot-enumerable series followed by one per series
        /// group. Series come before groups in Items, but display order comes from the Ordinal sort
        /// in ItemsView.
        /// </summary>
        private void RebuildItems()
        {
            var series = _Plot.Series.Where( s => s.IsPlotEnumerable );
            var seriesGroups = _Plot.SeriesGroups;

            // The query is lazy, so the factory runs while Reset enumerates it.
            var items = series.Select( s => (SeriesBaseViewModel)ViewModelFactory.CreateSeries( this, s ) )
                              .Concat( seriesGroups.Select( g => ViewModelFactory.CreateSeriesGroup( this, g ) ) );
            _Items.Reset( items );
        }
        
        /// <summary>
        /// Inserts the plot number into the resource format; with a format of "Plot {0}", plot
        /// number 3 gives "Plot 3".
        /// </summary>
        private string PlotNumberToIdLabel( int i )
        {
            return string.Format(PlotOptionsResources.PlotIdLabelFormat, i);
        }
        
    }
}
