/*
 * Hands out one proxy per model object, creating it on first request and returning the cached one
 * after that, so callers that ask for the same engine, chart, plot, series or property object
 * share a single wrapper. The public Get methods check the argument, pick the proxy type from the
 * model's runtime type, and then all go through GetOrCreate. GetOrCreate keeps a concurrent map
 * whose keys and values are both weak references, so neither the model nor the proxy is kept alive
 * by the cache. Every 1000th lookup also triggers Purge, which drops entries whose model or proxy
 * has been collected.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Threading;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    using PropertyLibrary = BelreVo.Platform.Application.ICS.Model.Property.PropertyLibrary;

    /// <summary>
    /// Factory class that creates proxy objects wrapping their respective model objects.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(IProxyFactory))]
    internal class ProxyFactory : IProxyFactory
    {
        /// <summary>
        /// Dictionary key that refers to a model weakly, so a cached entry does not keep its model
        /// from being collected.
        /// </summary>
        private class WeakKey : IEquatable<WeakKey>
        {
            private readonly WeakReference _Ref;
            /// <summary>
            /// Cached at construction because the target may be collected later, and the key's hash
            /// must stay the same while it sits in the dictionary.
            /// </summary>
            private readonly int _HashCode;

            public bool IsAlive
            {
                get { return _Ref.IsAlive; }
            }

            public WeakKey(object obj)
            {
                if (obj == null)
                {
                    throw new ArgumentNullException("obj");
                }

                // trackResurrection is true, so the target stays reachable through this reference
                // until the object is actually reclaimed, not just until it is finalized.
                _Ref = new WeakReference(obj, true);
                _HashCode = obj.GetHashCode();
            }

            public override int GetHashCode()
            {
                return _HashCode;
            }

            public override bool Equals(object obj)
            {
                return Equals(obj as WeakKey);
            }

            /// <summary>
            /// Compares the two targets by reference identity, because both are typed as object, so
            /// distinct model instances get distinct proxies even if the model type overrides
            /// Equals.
            /// </summary>
            public bool Equals(WeakKey other)
            {
                if (other == null)
                {
                    return false;
                }

                var target = _Ref.Target;
                var otherTarget = other._Ref.Target;
                return target == otherTarget;
            }
        }

        /// <summary>
        /// With a value of 1000, the 1000th, 2000th and 3000th calls to GetOrCreate, and so on,
        /// each run a purge before their lookup.
        /// </summary>
        private const int PurgeFrequency = 1000;
        private int _PurgeCount;

        private readonly ICoordinator _Coordinator;
        /// <summary>
        /// Maps a weak model key to a weak reference to its proxy, so a proxy lives only as long as
        /// some caller holds it, and a later request builds a fresh one.
        /// </summary>
        private readonly ConcurrentDictionary<WeakKey, WeakReference> _Proxies;
        private readonly object _ProxiesLock;

        [ImportingConstructor]
        public ProxyFactory(ICoordinator coordinator)
        {
            if (coordinator == null)
            {
                throw new ArgumentNullException("coordinator");
            }
            _Coordinator = coordinator;
            _Proxies = new ConcurrentDictionary<WeakKey, WeakReference>();
            _ProxiesLock = new object();
        }

        public EngineProxy GetEngineProxy(ICS_Engine engine)
        {
            if (engine == null)
            {
                throw new ArgumentNullException("engine");
            }

            return GetOrCreate(engine, en => new EngineProxy(engine, _Coordinator, this));
        }

        public ChartlistEngineProxy GetChartlistEngineProxy(ChartlistEngine engine)
        {
            if (engine == null)
            {
                throw new ArgumentNullException("engine");
            }

            return GetOrCreate(engine, en => new ChartlistEngineProxy(engine, _Coordinator, this));
        }

        public ChartProxy GetChartProxy(ICS_Chart chart)
        {
            // Contract.Requires calls are compiled only when CONTRACTS_FULL is defined, so this
            // check and the others like it may not run. A null that gets past them still fails
            // when GetOrCreate builds its WeakKey.
            Contract.Requires(chart != null, "Can't get a proxy from a null chart");
            // The dynamic cast makes overload resolution happen at run time, so a price,
            // yield-curve or spread chart reaches its own typed overload below.
            return GetChartProxy((dynamic)chart);  // dynamically dispatch for specific chart type proxies
        }

        public PriceChartProxy GetChartProxy(ICS_PriceChart chart)
        {
            Contract.Requires(chart != null);

            return GetOrCreate(
                chart,
                c => new PriceChartProxy(c, _Coordinator, this));
        }

        public YieldCurveChartProxy GetChartProxy(YieldCurveChart chart)
        {
            Contract.Requires(chart != null);

            return GetOrCreate(
                chart,
                c => new YieldCurveChartProxy(c, _Coordinator, this));
        }

        public SpreadChartProxy GetChartProxy(ICS_SpreadChart chart)
        {
            Contract.Requires(chart != null);

            return GetOrCreate(
                chart,
                c => new SpreadChartProxy(c, _Coordinator, this));
        }

        public PlotProxy GetPlotProxy(ICS_Plot plot)
        {
            if (plot == null)
            {
                throw new ArgumentNullException("plot");
            }

            // Zoom plots are checked first and always get a ZoomPlotProxy, before the yield-curve
            // spread check runs.
            var zoomPlot = plot as ZoomPlot;
            if (zoomPlot != null)
            {
                return GetOrCreate(zoomPlot, zp => new ZoomPlotProxy(zp, _Coordinator, this));
            }

            // A spread plot on a yield-curve chart is not cached under itself. It is redirected to
            // the overlord object the chart returns, so the resulting SpreadPlotProxy is keyed by
            // that overlord.
            var ycChart = plot.ChartParent as YieldCurveChart;
            if (ycChart != null && ycChart.IsSpreadPlot(plot))
            {
                return GetPlotProxy(ycChart.GetSpreadPlotOverlord(plot));
            }

            return GetOrCreate(plot, p => new PlotProxy(p, _Coordinator, this));
        }

        /// <summary>
        /// No null check here. A null overlord fails in WeakKey's constructor with an
        /// ArgumentNullException named obj.
        /// </summary>
        public SpreadPlotProxy GetPlotProxy(YieldCurveSpreadPlotOverlord plotOverlord)
        {
            return GetOrCreate(plotOverlord, p => new SpreadPlotProxy(p, _Coordinator, this));
        }

        public SeriesProxy GetSeriesProxy(ICS_Series series)
        {
            if (series == null)
            {
                throw new ArgumentNullException("series");
            }

            // Routes to the typed overloads by runtime type. Because TwoPointDrawingSeries is
            // tested before DrawingSeries, a series that matches both gets the two-point proxy.
            // Any unmatched series falls through to a plain SeriesProxy.
            if (series is ICS_PriceSeries)
            {
                return GetSeriesProxy((ICS_PriceSeries)series);
            }

            if (series is ICS_CompSeries)
            {
                return GetSeriesProxy((ICS_CompSeries)series);
            }

            if (series is TwoPointDrawingSeries)
            {
                return GetSeriesProxy((TwoPointDrawingSeries)series);
            }

            if (series is DrawingSeries)
            {
                return GetSeriesProxy((DrawingSeries)series);
            }

            if (series is ValuationLineSeries)
            {
                return GetSeriesProxy((ValuationLineSeries)series);
            }
            

            return GetOrCreate(series, s => new SeriesProxy(series, _Coordinator, this));
        }

        /// <summary>
        /// The typed overloads skip their own null check and rely on WeakKey to reject null. Each
        /// lambda ignores its parameter and captures the same series object instead.
        /// </summary>
        public ValuationLineSeriesProxy GetSeriesProxy(ValuationLineSeries series)
        {
            return GetOrCreate(series, s => new ValuationLineSeriesProxy(series, _Coordinator, this));
        }

        public PriceSeriesProxy GetSeriesProxy(ICS_PriceSeries series)
        {
            return GetOrCreate(series, s => new PriceSeriesProxy(series, _Coordinator, this));
        }

        public CompSeriesProxy GetSeriesProxy(ICS_CompSeries compSeries)
        {
            return GetOrCreate(compSeries, cs => new CompSeriesProxy(compSeries, _Coordinator, this));
        }

        public DrawingSeriesProxy GetSeriesProxy(DrawingSeries drawingSeries)
        {
            return GetOrCreate(drawingSeries, s => new DrawingSeriesProxy(drawingSeries, _Coordinator, this));
        }

        public TwoPointDrawingSeriesProxy GetSeriesProxy(TwoPointDrawingSeries drawingSeries)
        {
            return GetOrCreate(drawingSeries, s => new TwoPointDrawingSeriesProxy(drawingSeries, _Coordinator, this));
        }

        public SeriesGroupProxy GetSeriesGroupProxy(ICS_SeriesGroup seriesGroup)
        {
            if (seriesGroup == null)
            {
                throw new ArgumentNullException("seriesGroup");
            }

            return GetOrCreate(seriesGroup, g => new SeriesGroupProxy(g, _Coordinator, this));
        }

        public DataProxy GetDataProxy(ICS_Data data)
        {
            if (data == null)
            {
                throw new ArgumentNullException("data");
            }

            return GetOrCreate(data, d => new DataProxy(data, _Coordinator, this));
        }

        public DataDimensionProxy GetDataDimensionProxy(IcsDataDimension dataDimension)
        {
            Contract.Requires(dataDimension != null);

            return GetOrCreate(dataDimension, (dimension) => new DataDimensionProxy(dataDimension, _Coordinator, this));
        }

        public DrawingToolManagerProxy GetDrawingToolManagerProxy(DrawingToolsManager toolManager)
        {
            if (toolManager == null)
            {
                throw new ArgumentNullException("toolManager");
            }

            return GetOrCreate(toolManager, tm => new DrawingToolManagerProxy(tm, _Coordinator, this));
        }

        public GroupTechnicalParameterManagerProxy GetGroupTechnicalParameterManagerProxy(GroupTechnicalParameterManager groupTechParamManager)
        {
            Contract.Requires(groupTechParamManager != null);

            // The explicit type arguments fix TModel and TProxy, so the manager type itself, not a
            // subtype, is the one named in the call.
            return GetOrCreate<GroupTechnicalParameterManager, GroupTechnicalParameterManagerProxy>(groupTechParamManager, 
                                                                                                    gtpm => new GroupTechnicalParameterManagerProxy(gtpm, _Coordinator, this));
        }

        public SeriesTechnicalParameterManagerProxy GetSeriesTechnicalParameterManagerProxy(SeriesTechnicalParameterManager seriesTechParamManager)
        {
            Contract.Requires(seriesTechParamManager != null);

            return GetOrCreate<SeriesTechnicalParameterManager, SeriesTechnicalParameterManagerProxy>(seriesTechParamManager, 
                                                                                                        stpm => new SeriesTechnicalParameterManagerProxy(stpm, _Coordinator, this));
        }

        public FdsChartPropertyProxy GetPropertyProxy(FdsChartProperty prop)
        {
            if (prop == null)
            {
                throw new ArgumentNullException("prop");
            }

            // Series properties are handed to GetSeriesPropertyProxy so they get the
            // series-specific proxy. All other properties get the base FdsChartPropertyProxy.
            var seriesProp = prop as SeriesFdsChartProperty;
            if (seriesProp != null)
            {
                return GetSeriesPropertyProxy(seriesProp);
            }

            return GetOrCreate(prop, p => new FdsChartPropertyProxy(p, _Coordinator, this));
        }

        public SeriesFdsChartPropertyProxy GetSeriesPropertyProxy(SeriesFdsChartProperty prop)
        {
            if (prop == null)
            {
                throw new ArgumentNullException("prop");
            }

            return GetOrCreate(prop, p => new SeriesFdsChartPropertyProxy(p, _Coordinator, this));
        }


        public SeriesPropertiesCollectionProxy GetSeriesPropertiesCollectionProxy(SeriesFdsChartPropertyList seriesProps)
        {
            if (seriesProps == null)
            {
                throw new ArgumentNullException("seriesProps");
            }

            return GetOrCreate(seriesProps, sProps => new SeriesPropertiesCollectionProxy(sProps, _Coordinator, this));
        }

        public FdsChartPropertyLibraryProxy GetPropertyLibraryProxy(PropertyLibrary library)
        {
            if (library == null)
            {
                throw new ArgumentNullException("library");
            }

            return GetOrCreate(library, lib => new FdsChartPropertyLibraryProxy(lib, _Coordinator, this));
        }

        public FdsChartPropertyCategoryProxy GetPropertyCategoryProxy(BaseFdsChartPropertyCategory category)
        {
            if (category == null)
            {
                throw new ArgumentNullException("category");
            }

            // Only chart and series categories are supported. Any other category subtype ends in
            // the ArgumentException below rather than getting a generic proxy.
            if (category is ChartFdsChartPropertyCategory)
            {
                return GetOrCreate((ChartFdsChartPropertyCategory)category, cat => new ChartFdsChartPropertyCategoryProxy(cat, _Coordinator, this));
            }
            if (category is SeriesFdsChartPropertyCategory)
            {
                return GetOrCreate((SeriesFdsChartPropertyCategory)category, cat => new SeriesFdsChartPropertyCategoryProxy(cat, _Coordinator, this));
            }

            throw new ArgumentException("Tried to create a proxy for an invalid property category type");
        }

        public SeriesFdsChartPropertyInfoProxy GetSeriesPropertyInfoProxy(SeriesFdsChartPropertyInfo info)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }

            // Correlation infos are tested before stats infos, so an info that is both gets the
            // correlation proxy. Infos that are neither get the base info proxy.
            if (info is CorrelSeriesFdsChartPropertyInfo)
            {
                return GetCorrelSeriespropertyProxy((CorrelSeriesFdsChartPropertyInfo)info);
            }

            if (info is FdsStatsSeriesFdsChartPropertyInfo)
            {
                return GetFDSStatsSeriesPropertyProxy((FdsStatsSeriesFdsChartPropertyInfo)info);
            }

            return GetOrCreate(info, propInfo => new SeriesFdsChartPropertyInfoProxy(propInfo, _Coordinator, this));
        }

        public FDSStatsSeriesPropertyInfoProxy GetFDSStatsSeriesPropertyProxy(FdsStatsSeriesFdsChartPropertyInfo info)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }

            return GetOrCreate(info, propInfo => new FDSStatsSeriesPropertyInfoProxy(info, _Coordinator, this));
        }

        public CorrelSeriesPropertyInfoProxy GetCorrelSeriespropertyProxy(CorrelSeriesFdsChartPropertyInfo info)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }

            return GetOrCreate(info, propInfo => new CorrelSeriesPropertyInfoProxy(info, _Coordinator, this));
        }

        /// <summary>
        /// Looks up or creates the proxy for a model without taking a lock, retrying until one
        /// entry wins. Under a race, ctor can run more than once for the same model; only the
        /// instance stored in the map is returned, and the losing instances are dropped.
        /// </summary>
        private TProxy GetOrCreate<TModel, TProxy>(TModel model, Func<TModel, TProxy> ctor)
        {
            Contract.Ensures(Contract.Result<TProxy>() != null);

            // Interlocked.Increment keeps the counter exact across threads. After it wraps past
            // int.MaxValue it goes negative, and the modulo test still matches each multiple of
            // 1000.
            var purgeCount = Interlocked.Increment(ref _PurgeCount);
            if (purgeCount % PurgeFrequency == 0)
            {
                Purge();
            }
            
            // A new key is made for every call. It still finds the existing entry because hashing
            // uses the cached model hash and Equals compares targets by identity.
            var key = new WeakKey(model);

            while (true)
            {
                WeakReference existingRef;
                object existing;
                if (_Proxies.TryGetValue(key, out existingRef))
                {
                    existing = existingRef.Target;
                    // The entry's proxy is still alive, so it is returned. The cast assumes the
                    // proxy already stored for this model is of the requested proxy type.
                    if (existing != null)
                    {
                        return (TProxy)existing;
                    }

                    // The entry exists but its proxy was collected. A replacement is built and
                    // swapped in only if the entry still holds the same dead WeakReference, which
                    // is compared by reference.
                    var newInstance = ctor(model);
                    if (_Proxies.TryUpdate(key, new WeakReference(newInstance, true), existingRef))
                    {
                        return newInstance;
                    }
                    // Another thread replaced the entry first, so the loop runs again and will
                    // normally return that thread's proxy.
                    continue;
                }

                var instance = ctor(model);
                // If TryAdd fails, another thread added the key in the meantime. The loop repeats
                // and takes the TryGetValue path on the next pass.
                if (_Proxies.TryAdd(key, new WeakReference(instance, true)))
                {
                    return instance;
                }
            }
        }

        private void Purge()
        {
            // Iterates over a snapshot array, so entries added or removed by other threads during
            // the purge do not disturb the loop.
            foreach (var item in _Proxies.ToArray())
            {
                // An entry is removed if either its model or its proxy has been collected. A dead
                // model can never be looked up again, and a dead proxy would be rebuilt on demand
                // anyway.
                if (!item.Key.IsAlive || !item.Value.IsAlive)
                {
                    WeakReference temp;
                    // TryRemove may fail if another thread already removed the key, and that
                    // result is ignored.
                    _Proxies.TryRemove(item.Key, out temp);
                }
            }
        }
    }
}
