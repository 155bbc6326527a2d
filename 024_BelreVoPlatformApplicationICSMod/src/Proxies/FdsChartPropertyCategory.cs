/*
 * Wraps chart property categories in proxies that expose their properties as proxy collections and
 * send add and remove requests to the model through NonChartDirtyActionOnModelThread. The abstract
 * base binds the category type and owns PropertyCollectionChanged, which each subclass raises in
 * its own way. The chart variant passes along the changes of its one transformed collection as
 * they are. The series variant keeps one SeriesPropertiesCollectionProxy per series entry and
 * flattens their properties into one ordered sequence. It turns changes to the set of series into
 * Add or Remove events that carry the affected property proxies, and it forwards changes made
 * inside each series' collection.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Linq;
    using System.Threading.Tasks;
    using BelreVo.Platform.Application.ICS.General;
    using Core;
    using Property;
    using Property.Definition;

    /// <summary>
    /// Proxy to FDS Chart Property Category.
    /// </summary>
    public abstract class FdsChartPropertyCategoryProxy : ModelProxy
    {
        private readonly BaseFdsChartPropertyCategory _propertyCategory;
        private readonly BoundProperty<FdsChartPropertyCategoryType> _categoryType;
        /// <summary>
        /// Subclasses raise this only through RaisePropertyCollectionChanged, so listeners see
        /// property proxies in the args and never per-series collection proxies.
        /// </summary>
        public WeakAwareEvent<NotifyCollectionChangedEventArgs> PropertyCollectionChanged = new WeakAwareEvent<NotifyCollectionChangedEventArgs>();

        protected FdsChartPropertyCategoryProxy(BaseFdsChartPropertyCategory category, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(category, coordinator, proxyFactory)
        {
            _propertyCategory = category;
            // Binds the model's "CategoryType" property, so CategoryType reads the bound value and
            // never queries the model directly.
            _categoryType = BindProperty<FdsChartPropertyCategoryType>("CategoryType", _propertyCategory);
        }

        public abstract IEnumerable<FdsChartPropertyProxy> Properties { get; }

        public FdsChartPropertyCategoryType CategoryType => _categoryType.Value;

        public abstract Task AddPropertyAsync(FdsChartPropertyDefinition lb);

        public abstract Task RemovePropertyAsync(string name);

        protected void RaisePropertyCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            PropertyCollectionChanged?.Invoke(sender, args);
        }
    }

    /// <summary>
    /// Proxy To Chart FDS Chart Property Category.
    /// </summary>
    public class ChartFdsChartPropertyCategoryProxy : FdsChartPropertyCategoryProxy
    {
        private readonly ChartFdsChartPropertyCategory _chartCategory;
        private readonly TransformedCollectionProperty<FdsChartProperty, FdsChartPropertyProxy> _properties;
        public override IEnumerable<FdsChartPropertyProxy> Properties => _properties.Value;

        public override Task AddPropertyAsync(FdsChartPropertyDefinition lb)
        {
            return NonChartDirtyActionOnModelThread(() =>
            {
                _chartCategory.AddProperty(lb);
            });
        }

        public override Task RemovePropertyAsync(string name)
        {
            return NonChartDirtyActionOnModelThread(() =>
            {
                _chartCategory.RemoveProperty(name);
            });
        }

        public ChartFdsChartPropertyCategoryProxy(ChartFdsChartPropertyCategory category, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(category, coordinator, proxyFactory)
        {
            _chartCategory = category;

            _properties = TransformCollection<FdsChartProperty, FdsChartPropertyProxy>(
                nameof(Properties),
                _chartCategory,
                proxyFactory.GetPropertyProxy);
            // Each change of the transformed collection is re-raised unchanged, with that
            // collection as the sender.
            _properties.CollectionChanged += RaisePropertyCollectionChanged;
        }
    }

    public class SeriesFdsChartPropertyCategoryProxy : FdsChartPropertyCategoryProxy
    {
        private readonly SeriesFdsChartPropertyCategory _seriesCategory;
        private readonly TransformedCollectionProperty<KeyValuePair<ICS_Series, SeriesFdsChartPropertyList>, SeriesPropertiesCollectionProxy> _propsBySeries;

        /// <summary>
        /// Rebuilt on every enumeration by flattening all series' properties and sorting them by
        /// the key Util.GetNumAfterChar gives for 'P'. Null or empty names get key 0. LINQ orderby
        /// is stable, so properties with equal keys keep their series order.
        /// </summary>
        public override IEnumerable<FdsChartPropertyProxy> Properties => 
            (from seriesProps in _propsBySeries.Value 
                from prop in seriesProps.Properties 
                    orderby string.IsNullOrEmpty(prop.Name) ? 0 : Util.GetNumAfterChar(prop.Name, 'P') 
                    select prop);

        public override Task AddPropertyAsync(FdsChartPropertyDefinition lb)
        {
            return NonChartDirtyActionOnModelThread(() =>
            {
                _seriesCategory.AddSeriesPropertyInfo(lb);
            });
        }

        public override Task RemovePropertyAsync(string name)
        {
            return NonChartDirtyActionOnModelThread(() =>
            {
                _seriesCategory.RemoveSeriesPropertyInfo(name);
            });
        }

        /// <summary>
        /// Runs in two phases and returns nothing to await. Names are fetched on the model thread
        /// and applied on the UI thread. The dictionary is filled only by the model task and read
        /// only by the continuation, which starts after that task ends. If the task fails, no name
        /// is applied: this happens if the Cast meets a property proxy of another type, or if Add
        /// meets a duplicate key.
        /// </summary>
        public void RefreshUndecoratedNamesAsync()
        {
            var proxiesToNames = new Dictionary<SeriesFdsChartPropertyProxy, string>();
            var task = Coordinator.ScheduleOnModel(() => {
                foreach (var prop in Properties.Cast<SeriesFdsChartPropertyProxy>())
                {
                    proxiesToNames.Add(prop, prop.RefetchUndecoratedName());
                }
            }, TaskCreationOptions.None);


            Coordinator.ContinueOnUI(task, () => {
                foreach (var kpair in proxiesToNames)
                {
                    kpair.Key.SetUndecoratedName(kpair.Value);
                }
                }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public SeriesFdsChartPropertyCategoryProxy(SeriesFdsChartPropertyCategory category, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(category, coordinator, proxyFactory)
        {
            _seriesCategory = category;

            _propsBySeries = TransformCollection<KeyValuePair<ICS_Series, SeriesFdsChartPropertyList>, SeriesPropertiesCollectionProxy>(
                nameof(Properties),
                _seriesCategory,
                kvp => proxyFactory.GetSeriesPropertiesCollectionProxy(kvp.Value));
            // Changes to the set of series are translated into property-level events by
            // OnSeriesPropertyCollectionsChanged, not forwarded as they are.
            _propsBySeries.CollectionChanged += OnSeriesPropertyCollectionsChanged;
        }

        private void OnSeriesPropertyCollectionsChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            // An Add announces the properties of each new series and subscribes to that series'
            // own changes.
            if (args.Action == NotifyCollectionChangedAction.Add)
            {
                foreach (SeriesPropertiesCollectionProxy proxy in args.NewItems)
                {
                    AddSeriesPropsColl(proxy);
                }
            }
            else if (args.Action == NotifyCollectionChangedAction.Remove)
            {
                // A Remove announces that each removed series' properties are gone.
                foreach (SeriesPropertiesCollectionProxy proxy in args.OldItems)
                {
                    RemoveSeriesPropsColl(proxy);
                }
            }
            else if (args.Action == NotifyCollectionChangedAction.Reset)
            {
                // A Reset raises no Reset event of its own: each current series is announced as an
                // Add and subscribed again. Move and Replace reach the throw below.
                foreach (var proxy in _propsBySeries)
                    AddSeriesPropsColl(proxy);
            }
            else 
                throw new System.InvalidOperationException("Performed an unexpected sturcture manipulation");
        }

        private void RemoveSeriesPropsColl(SeriesPropertiesCollectionProxy toRemove)
        {
            // ToList takes a snapshot, so the args keep a fixed list even if the series collection
            // changes later.
            var args = new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, toRemove.Properties.ToList());
            RaisePropertyCollectionChanged(this, args);
        }

        private void AddSeriesPropsColl(SeriesPropertiesCollectionProxy toAdd)
        {
            var args = new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, toAdd.Properties.ToList());
            RaisePropertyCollectionChanged(this, args);

            // Subscribes after the Add is raised, so listeners learn of the existing properties
            // before any later change inside this series. Those later changes arrive with the
            // inner collection as sender.
            toAdd.PropertyCollectionChanged += RaisePropertyCollectionChanged;
        }
    }

    /// <summary>
    /// Wraps one series' property list as a collection of property proxies and re-raises its
    /// collection changes through a plain event.
    /// </summary>
    public class SeriesPropertiesCollectionProxy : ModelProxy
    {
        private readonly SeriesFdsChartPropertyList _seriesProps;
        private readonly TransformedCollectionProperty<SeriesFdsChartProperty, FdsChartPropertyProxy> _properties;

        public IEnumerable<FdsChartPropertyProxy> Properties => _properties.Value;

        public event NotifyCollectionChangedEventHandler PropertyCollectionChanged;

        public SeriesPropertiesCollectionProxy(
            SeriesFdsChartPropertyList seriesPropsColl,
            ICoordinator coordinator,
            IProxyFactory proxyFactory)
            : base(seriesPropsColl, coordinator, proxyFactory)
        {
            _seriesProps = seriesPropsColl;

            _properties = TransformCollection<SeriesFdsChartProperty, FdsChartPropertyProxy>(
                nameof(Properties),
                _seriesProps,
                proxyFactory.GetPropertyProxy);
            // Each change is forwarded unchanged, with the transformed collection as sender.
            _properties.CollectionChanged += RaisePropertyCollectionChanged;
        }

        private void RaisePropertyCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            PropertyCollectionChanged?.Invoke(sender, args);
        }
    }
}
