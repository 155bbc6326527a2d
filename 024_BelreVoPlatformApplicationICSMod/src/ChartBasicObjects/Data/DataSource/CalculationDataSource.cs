/*
 * Abstract base for chart data sources whose series is computed from several underlying data
 * objects, called non-transformed children and keyed by the keys of the definition's
 * NonTransformedDefinitions. The constructor builds one child per key and subscribes to each
 * child's DataPointsChanged event. Subclasses implement RequestUpdate and ProcessUpdate. Each
 * RequestUpdate must reset the cache and assign Transformation before children report changes. On
 * a real-time change, OnChildrenDataChanged adds the changed child's points to
 * CachedNonTransformedDataPoints. When the cache can hand back points, it runs
 * Transformation.TransformRT over them and raises DataSourceUpdated.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using TransformationDefinition = BelreVo.Platform.Application.ICS.Model.DataDefinition.TransformationDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    public abstract class CalculationDataSource
    {
        #region Fields

        // contains information about all children, whether their transformed or not.
        protected readonly Dictionary<string, DataChildInfo> NonTransformedDataChildren;

        // caches the recent data points for each tickers
        protected DataPointsCache CachedNonTransformedDataPoints;

        /// <summary>
        /// Kept so CreateNewInternalDataCache can rebuild the cache later with the same keys the
        /// children were created with.
        /// </summary>
        private readonly CalculationBaseDefinition _definition;
        /// <summary>
        /// Subclasses compare this with FrequencySetting.Blank; any other value replaces the
        /// request frequency sent to the non-transformed children.
        /// </summary>
        protected readonly FrequencySetting CalculationFrequency;
        protected readonly IServiceProvider _services;
        protected readonly TransformationDefinition TransformationDef;

        /// <summary>
        /// Not readonly because the intraday subclass replaces it after this constructor has run;
        /// it is passed along with every DataSourceUpdated event.
        /// </summary>
        protected DataTypes Types;
        // applying transformations for each tickers.
        protected IIntradayTransformation Transformation;

        #endregion

        #region interface

        #region inner class

        /// <summary>
        /// Holds only the child data object, as the value type of NonTransformedDataChildren.
        /// </summary>
        protected class DataChildInfo
        {
            #region Constructors

            public DataChildInfo(IIcsData dataChild)
            {
                Contract.Requires(dataChild != null);
                DataChild = dataChild;
            }

            #endregion

            #region Fields

            public readonly IIcsData DataChild;

            #endregion
        }

        #endregion

        #region request functions

        /// <summary>
        /// Implementations call CreateNewInternalDataCache and assign Transformation here, since
        /// OnChildrenDataChanged and ProcessUpdate both rely on a fresh cache and a non-null
        /// Transformation.
        /// </summary>
        public abstract void RequestUpdate(DataRequestGroup group, DataSourceParameter para);

        public abstract void ProcessUpdate(DataRequestGroup group);

        // you have to change the time series transformation obj to make each tickers processing,
        // though the only accepting done transformation obj is exist.
        public virtual void SetTransformations(IEnumerable<IIntradayTransformation> trans)
        {
            Contract.Requires(trans != null);
            // trans is enumerated again for every child, so it must be a sequence that can be read
            // more than once.
            foreach (var child in NonTransformedDataChildren.Values)
            {
                // Each child gets its own list, so changing one child's transformations leaves the
                // others untouched.
                var trs = new List<IIntradayTransformation>(trans.Count());
                foreach (var tran in trans)
                {
                    // For IndexTransformation and RelativeTransformation this copy is replaced
                    // below by a With result built from the original, bound to this child's object
                    // type; every other kind is added as the plain copy.
                    var moddedTran = tran.Copy();
                    // we are making a ticker dependent transformation here, so each child gets its own copy of the transformations.
                    var indexT = tran as IndexTransformation;
                    if (indexT != null)
                    {
                        moddedTran = indexT.With(parentObjectTyp: child.DataChild.Type);
                    }
                    var relT = tran as RelativeTransformation;
                    if (relT != null)
                    {
                        // The relative ticker is cleared, so each child's relative transformation
                        // carries only its own parent object type.
                        moddedTran = relT.With(
                            parentObjType: child.DataChild.Type,
                            relativeTicker: string.Empty);
                    }
                    trs.Add(moddedTran);
                }
                child.DataChild.ApplyIntradayTransformations(trs);
            }
        }

        /// <summary>
        /// Every child receives the same ticker.
        /// </summary>
        public virtual void SetTicker(string ticker)
        {
            Contract.Requires(ticker != null);
            foreach (var child in NonTransformedDataChildren.Values)
            {
                child.DataChild.SetTicker(ticker);
            }
        }

        /// <summary>
        /// Every child is re-parented to the same object.
        /// </summary>
        public virtual void SetParent(ICS_Object parent)
        {
            Contract.Requires(parent != null);
            foreach (var child in NonTransformedDataChildren.Values)
            {
                child.DataChild.Parent = parent;
            }
        }

        #endregion

        #region constructor

        protected CalculationDataSource(
            CalculationBaseDefinition definition,
            TransformationDefinition transformationDef,
            FrequencySetting calculationFrequency,
            DataTypes types,
            ICS_State state, bool isTransformable)
        {
            Contract.Requires(definition != null);
            Contract.Requires(transformationDef != null);
            Contract.Requires(calculationFrequency != null);
            Contract.Requires(types != null);
            Contract.Requires(state != null);

            // Created before the loop below fills it; Dictionary.Add throws if two definitions
            // share a key.
            NonTransformedDataChildren = new Dictionary<string, DataChildInfo>();
            TransformationDef = transformationDef;
            CalculationFrequency = calculationFrequency;
            Types = types;


            _services = state.ServiceProvider;
            _definition = definition;

            // Builds the cache with one slot per definition key before any child is subscribed, so
            // change events always find a cache.
            CreateNewInternalDataCache();

            // 1. Create all NonTransformedChildren
            foreach (var pair in definition.NonTransformedDefinitions)
            {
                var key = pair.Key;
                var def = pair.Value.Definition;

                var dataObj = GenerateDataObject(def, state, isTransformable);

                NonTransformedDataChildren.Add(key, new DataChildInfo(dataObj));

                // 1.1. Create the series transformation for all data objs so we can get the 'raw' data points
                if (state.GetIcsChart().SuportsSeriesLevelTransformations() && !PlotModeTransformation.ContainsPlotModeTransformation(def.FqlDataItem.Y.FqlCode))
                {
                    // A PlotModeTransformation is put first only when the chart supports
                    // series-level transformations and the Y FQL code doesn't already contain one,
                    // so it is never applied twice.
                    var seriesTransformations = new SeriesTransformationsList();
                    seriesTransformations.InsertTransformation(0, new PlotModeTransformation());
                    dataObj.SetSeriesTransformations(seriesTransformations);
                }

                // The handler is virtual, so a subclass override also receives these events.
                dataObj.DataPointsChanged += OnChildrenDataChanged;
            }
        }

        /// <summary>
        /// Only the non-transformed children are disconnected here; subclasses with extra children
        /// must disconnect those themselves.
        /// </summary>
        public virtual void CancelRealTimeRequest()
        {
            foreach (var child in NonTransformedDataChildren.Values)
            {
                child.DataChild.DisconnectFromDataSource();
            }
        }
        #endregion

        #endregion

        #region factory

        /// <summary>
        /// Any definition that is not a DataItemDefinition goes through the
        /// CalculationDataItemDefinition branch via an as-cast. The new object is created with an
        /// empty chart info and a no-op axis, so it is not tied to any chart axis.
        /// </summary>
        protected IIcsData GenerateDataObject(IDataItemDefinition def, ICS_State state, bool isTransformable)
        {
            Contract.Requires(def != null);
            Contract.Requires(state != null);

            var dataSourceDescriptor = def is DataItemDefinition
                                        ? new DataSourceDescriptor(def as DataItemDefinition, FdsChartInfo.Empty)
                                        : new DataSourceDescriptor(def as CalculationDataItemDefinition, FdsChartInfo.Empty);

            var dataNamesForFdsChartItem = ICS_Data.GenerateAlvatecChartDataNames("Non FdsChart Data", def);
            var dataObj = ICS_Factories.CreateDataObject(state, dataSourceDescriptor, dataNamesForFdsChartItem, NoopAxis.Instance, isTransformable);
            return dataObj;
        }

        #endregion

        #region events

        public event EventHandler<DataSourceUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Copying the delegate to a local means an unsubscribe between the null check and the call
        /// can't cause a null invocation.
        /// </summary>
        protected void RaiseDataSourceUpdated(object sender, DataSourceUpdatedEventArgs args)
        {
            var handler = DataSourceUpdated;
            if (handler != null) handler(sender, args);
        }

        #endregion

        #region Auxiliary protected methods

        /// <summary>
        /// Replacing the cache throws away all points gathered so far; it runs at construction and
        /// at the start of every RequestUpdate.
        /// </summary>
        protected void CreateNewInternalDataCache()
        {
            CachedNonTransformedDataPoints = new DataPointsCache(_definition.NonTransformedDefinitions.Select(x => x.Key));
        }

        #endregion

        #region private methods

        protected virtual void OnChildrenDataChanged(object sender, DataPointsChangedEventArgs args)
        {
            Contract.Requires(args != null);
            // Changes whose operation is the enum's default value are ignored before anything is
            // cached.
            if (args.DataOperation == default(DataOperationType)) return;

            // find the corresponding key and the children
            foreach (var nonTransChild in NonTransformedDataChildren)
            {
                var key = nonTransChild.Key;
                var nonTransformedChild = nonTransChild.Value.DataChild;
                // update the cached data point from that index (the transformed data point might add more than 1 pt
                // for the last existing one)
                // but if there is just one it will wipe out all the data from that pt to the end
                // so here we need to handle it.
                if (sender == nonTransformedChild)
                {
                    IEnumerable<DataPoint> dataPoints;
                    // With more than one point, the read starts one index early so the point
                    // before the change is cached again. For example, FirstAffectedIndex 5 on a
                    // 10-point child reads from index 4. With a single point, the read starts at
                    // FirstAffectedIndex itself.
                    if (nonTransformedChild.GetScaledDataPoints().Count() > 1)
                    {
                        dataPoints = nonTransformedChild.GetScaledDataPointsFromIndex(args.FirstAffectedIndex - 1);
                    }
                    else
                    {
                        dataPoints = nonTransformedChild.GetScaledDataPointsFromIndex(args.FirstAffectedIndex);
                    }
                    CachedNonTransformedDataPoints.AddDataPoints(key, dataPoints);
                    // Only the first child that matches the sender is cached. A sender that is not
                    // a child adds nothing but still reaches the check below.
                    break;
                }
            }
            // then check there is any dp cached for all keys.
            Dictionary<string, DataPoint[]> dataPointsToTransform;
            // The transformation runs only when the cache yields a point set.
            if (CachedNonTransformedDataPoints.TryGetDataPoints(out dataPointsToTransform))
            {
                DataSourceUpdatedType updateType;
                switch (args.DataOperation)
                {
                    case DataOperationType.Merge:
                        updateType = DataSourceUpdatedType.UpdateExistingPoints;
                        break;
                    case DataOperationType.Append:
                        updateType = DataSourceUpdatedType.Append;
                        break;
                    default:
                        // Any other operation throws, but only once the cache has produced data.
                        throw new NotImplementedException("Unknown type");
                }

                // transform it and raise the notification.
                var transformedDataPoints = Transformation.TransformRT(dataPointsToTransform);
                // Transformed points are reported with the current Types, so the intraday
                // subclass's X-type change is honoured.
                RaiseDataSourceUpdated(this, new DataSourceUpdatedEventArgs(updateType, Types, transformedDataPoints));
            }
        }

        #endregion
    }
}
