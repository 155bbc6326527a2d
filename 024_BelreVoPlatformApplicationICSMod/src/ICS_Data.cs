/*
 * Represents one X/Y data series on a chart: it owns a data source manager that fetches the data,
 * listens to that manager's events, keeps the returned points in a DataBucket and raises
 * DataPointsChanged with the index of the first changed point. Fetching has two phases that share
 * one DataRequestGroup: RequestUpdate clears the bucket and adds label, data and attribute
 * requests, and ProcessUpdate reads the results back once the group has run. The series FQL is
 * held in three forms: the original definitions, a transformed copy that has the series
 * transformations merged in through the formula metadata cache, and a substituted copy reported by
 * the manager. Fetch variables are layered from chart to plot to series. Stored points can be read
 * unscaled from the bucket or translated through the X axis.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Runtime.ExceptionServices;
using Microsoft.Win32;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ICS_Data : ICS_Object, IIcsData, IDisposable
    {
        /// <summary>
        /// Builds the X and Y dimension names from "DataItemId(seriesName)" with an "X:" or "Y:"
        /// prefix; for example, DataItemId "P" and series "S1" give "X:P(S1)" and "Y:P(S1)".
        /// </summary>
        public static FdsChartDataNameInfo GenerateAlvatecChartDataNames(string seriesName, IDataItemDefinition definition)
        {
            Contract.Requires(!string.IsNullOrEmpty(seriesName));
            Contract.Requires(definition != null);

            string identifier = string.Format("{0}({1})", definition.DataItemId, seriesName);

            string beforeX = string.Format("X:{0}", identifier);
            string beforeY = string.Format("Y:{0}", identifier);

            var alvatecChartDataNames = new FdsChartDataNameInfo(beforeX, beforeY);
            return alvatecChartDataNames;
        }

        /// <summary>
        /// Holds the subscribers of DataPointsChanged; the event's add and remove go through it,
        /// and RaiseDataPointsChanged invokes it with this instance as the sender.
        /// </summary>
        private readonly WeakAwareEvent<DataPointsChangedEventArgs> _dataPointsChanged = new WeakAwareEvent<DataPointsChangedEventArgs>();

        private readonly FdsChartDataNameInfo _alvatecChartObjectNames;
        protected bool _showInGrid = true;
        private ICS_Series _seriesParent;
        private IDataSourceManager _dataSourceManager;
        /// <summary>
        /// Starts as the descriptor definition's FQL. GetFQLCode rebuilds its Y formula while
        /// transformations are pending, and the manager's TransformationAppliedFqlItemUpdated event
        /// replaces it as a whole.
        /// </summary>
        private FqlDataItemDefinitions _transformedFqlCode;
        /// <summary>
        /// Empty until the manager raises SubstitutedFqlItemUpdated; the auditability and audit
        /// link requests build their formulas from its Y code.
        /// </summary>
        private FqlDataItemDefinitions _substitutedFqlCode;
        private readonly ObservableProperty<IcsDataDimension> _xDimension;
        private readonly ObservableProperty<IcsDataDimension> _yDimension;
        private readonly FqlDataItemDefinitions _originalFqlDataItemDefinitions;
        private readonly DataSourceDescriptor _descriptor;
        /// <summary>
        /// Set by SetSeriesTransformations and cleared by GetFQLCode once the Y formula has been
        /// rebuilt with the new transformations.
        /// </summary>
        private bool _fqlNeedResolving;
        private IReadOnlySeriesTransformationsList _seriesTransformations = new SeriesTransformationsList();
        /// <summary>
        /// Defaults to true, and With does not carry it over, so a copy starts out forced out of
        /// the data grid.
        /// </summary>
        private bool _isForcedOutOfDataGrid = true;
        /// <summary>
        /// Automatic is not a usable fetch frequency; GetResolvedFreq and
        /// ResolveFrequencyForAlvatecChart turn it into a concrete setting before use.
        /// </summary>
        private FrequencySetting _frequency = FrequencySetting.Automatic;
        private bool _disposed;

        public event EventHandler<DataPointsChangedEventArgs> DataPointsChanged
        {
            add { _dataPointsChanged.Add(value); }
            remove { _dataPointsChanged.Remove(value); }
        }

        /// <summary>
        /// Set at the end of the constructor; With passes it on unless the caller supplies a new
        /// value.
        /// </summary>
        public readonly bool IsTransformable;

        public IDataSourceManager DataSourceManager
        {
            get
            {
                return _dataSourceManager;
            }
            // The order matters: handlers are detached while the property still returns the old
            // manager, then the old manager is disposed, and only after the new one is stored are
            // the handlers attached to it. In the constructor the field is still null, so the
            // first assignment only attaches.
            protected set
            {
                Contract.Requires(value != null);

                if (_dataSourceManager != null)
                {
                    // Detach from events in order to make sure that we can GC the previous manager
                    AssignOrRemoveEventsFromDataSourceManager(false);

                    _dataSourceManager.Dispose();
                }

                _dataSourceManager = value;

                AssignOrRemoveEventsFromDataSourceManager(true);
            }
        }


        public bool NeedsTicker
        {
            get { return Descriptor.Definition.NeedsTicker; }
        }

        public bool SupportsFiscalFrequencies
        {
            get { return Descriptor.Definition.SupportsFiscalFrequencies; }
        }

        /// <summary>
        /// Only the setter is overridden; a calculation-based manager is also given the new parent
        /// so its calculations follow the object's place in the tree.
        /// </summary>
        public override ICS_Object Parent
        {
            set
            {
                base.Parent = value;
                if (DataSourceManager is CalculationDataSourceManager)
                {
                    (DataSourceManager as CalculationDataSourceManager).SetParent(value);
                }
            }
        }

        public IcsDataDimension X { get { return _xDimension.Value; } }
        public IcsDataDimension Y { get { return _yDimension.Value; } }

        /// <summary>
        /// Lazy iterator: X and Y are read from their properties each time the sequence is
        /// enumerated, not when it is created.
        /// </summary>
        public IEnumerable<IcsDataDimension> DataDimensions
        {
            get
            {
                yield return X;
                yield return Y;
            }
        }

        /// <summary>
        /// An explicit label wins. Only when it is null or empty is the dictionary's label
        /// attribute used; if that is also absent, the original null or empty label is returned.
        /// </summary>
        static private string GenerateLabel(string label, IDictionary<string, string> attributeDictionary)
        {
            string iValue;

            if ((string.IsNullOrEmpty(label))
                 && (attributeDictionary.TryGetValue(FdsChartConstants.Label, out iValue)))
            {
                return iValue;
            }

            return label;
        }

        /// <summary>
        /// Null attributes leave the dimension unchanged. Keys accepted by Attributes.IsIcsAttr
        /// become user attributes and every other key becomes a build attribute.
        /// </summary>
        private void InitializeObjectAttributes(IcsDataDimension icsDataDimension,
                    IEnumerable<KeyValuePair<string, string>> attributes)
        {
            if (attributes == null)
            {
                return;
            }

            foreach (KeyValuePair<string, string> keyValuePair in attributes)
            {
                if (Attributes.IsIcsAttr(keyValuePair.Key))
                {
                    icsDataDimension.ObjectAttributes.ChangeUserAttribute(keyValuePair.Key, keyValuePair.Value);
                }
                else
                {
                    icsDataDimension.ObjectAttributes.ChangeBuildAttribute(keyValuePair.Key, keyValuePair.Value);
                }
            }
        }

        private void InitializeObjectAttributesForDimensions(IEnumerable<KeyValuePair<string, string>> xAttrs, IEnumerable<KeyValuePair<string, string>> yAttrs)
        {
            InitializeObjectAttributes(X, xAttrs);

            InitializeObjectAttributes(Y, yAttrs);
        }

        public FqlDataItemDefinitions OriginalFqlDataItemDefinitions { get { return _originalFqlDataItemDefinitions; } }

        /// <summary>
        /// Steps follow dependencies: the bucket is built from the definition's data types, the X
        /// and Y dimensions must exist as properties before labels and attributes are written to
        /// them, and the data source manager is created only after that.
        /// </summary>
        public ICS_Data(ICS_State state,
            DataSourceDescriptor descriptor,
            FdsChartDataNameInfo alvatecChartObjectNames,
            FqlDataItemDefinitions originalFql,
            bool isTransformable, IXAxis xAxis = null, string relativeBaseFql = "")
            : base(state)
        {
            Contract.Requires(descriptor != null);
            Contract.Requires(alvatecChartObjectNames != null);

            _originalFqlDataItemDefinitions = originalFql;
            _alvatecChartObjectNames = alvatecChartObjectNames;
            // Without an axis the series gets NoopAxis.Instance, so XAxis is never null in this
            // class.
            XAxis = xAxis ?? NoopAxis.Instance;
            _descriptor = descriptor;

            IDataItemDefinition definitionFromDescriptor = _descriptor.Definition;
            _dataBucket = new DataBucket(definitionFromDescriptor.Types);

            var x = new IcsDataDimension(this, state, alvatecChartObjectNames.X, IcsDataDimension.DimensionSpecification.X);
            var y = new IcsDataDimension(this, state, alvatecChartObjectNames.Y, IcsDataDimension.DimensionSpecification.Y);
            _xDimension = CreateProperty(XPropertyName, x);
            _yDimension = CreateProperty(YPropertyName, y);
            var xAttributes = descriptor.ChartInfo.GetAllXAttributes();
            var yAttributes = descriptor.ChartInfo.GetAllYAttributes();
            X.Label = GenerateLabel(descriptor.ChartInfo.XLabel.Label, xAttributes);
            Y.Label = GenerateLabel(descriptor.ChartInfo.YLabel.Label, yAttributes);

            InitializeObjectAttributesForDimensions(xAttributes, yAttributes);

            // Written after the attribute loop, so the resolved label replaces any label entry
            // that came in with the X or Y attribute lists.
            X.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, X.Label);
            Y.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, Y.Label);

            IDataSourceManagerFactory factory = _state.GetDataSourceManagerFactory();
            // Assigning through the property attaches the manager's FQL and data events; since no
            // manager existed yet, nothing is disposed.
            DataSourceManager = factory.CreateDataSourceManager(this, definitionFromDescriptor);

            _transformedFqlCode = definitionFromDescriptor.FqlDataItem;
            _substitutedFqlCode = FqlDataItemDefinitions.Empty;

            _type = "ICS Data";
            IsTransformable = isTransformable;
        }

        /// <summary>
        /// Builds a new instance from this one, with any non-null argument replacing the matching
        /// value, and copies the frequency through the initializer. The copy gets its own bucket,
        /// its own manager from the factory, an empty transformation list and the default grid
        /// flag, so none of those values is taken from this instance.
        /// </summary>
        public ICS_Data With(ICS_State state = null, DataSourceDescriptor descriptor = null,
            FdsChartDataNameInfo alvatecChartObjectNames = null, FqlDataItemDefinitions originalFql = null,
            bool? isTransformable = null, IXAxis xAxis = null)
        {
            return new ICS_Data(state ?? _state,
                descriptor ?? _descriptor, // idealy this is not the same instance.
                alvatecChartObjectNames ?? _alvatecChartObjectNames,
                originalFql ?? _originalFqlDataItemDefinitions,
                isTransformable ?? IsTransformable,
                xAxis ?? XAxis,
                relativeBaseFql: "")
            {
                Frequency = _frequency
            };
        }

        private readonly DataBucket _dataBucket;

        /// <summary>
        /// Looked up through the host settings service on every read, so it follows changes made to
        /// the host settings.
        /// </summary>
        public TimeZoneInfo CurrentTimeZone
        {
            get { return _state.ServiceProvider.GetService<IHostSettingsService>().TimeZone; }
        }

        #region Event locks
        /// <summary>
        /// Tells the chart that this series' data changed, identifying the series by the Y
        /// dimension's name.
        /// </summary>
        internal void RaiseDataUpdatedChartEvent()
        {
            _state.GetIcsChart().RaiseChartEvent(new DataUpdatedEventArgs(Y.Name));
        }
        #endregion

        public DataSourceDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        /// <summary>
        /// True only when the Y dimension's name begins with "X:". The check is ordinal and
        /// case-sensitive.
        /// </summary>
        public bool AreXYReversed()
        {
            // Names built by GenerateAlvatecChartDataNames give the Y dimension the "Y:" prefix,
            // so for those names this is false unless the X and Y names were swapped when passed
            // in.
            return Y.Name.StartsWith("X:", StringComparison.Ordinal);
        }

        /// <summary>
        /// Parses the data mappings out of the transformed Y formula as it is stored and checks,
        /// ignoring case, whether the given text occurs; it does not call GetFQLCode, so pending
        /// transformations are not resolved first.
        /// </summary>
        public bool ParsedFqlContains(string val)
        {
            return _state.GetIcsChart().GetDataMapping(false).ParseOutDataMappings(_transformedFqlCode.Y.FqlCode).Contains(val, StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// True when the parsed formula mentions the varCCY variable.
        /// </summary>
        public bool SupportsCurrency { get { return ParsedFqlContains("varCCY"); } }

        /// <summary>
        /// True when the parsed formula mentions the varFRQ variable, the same variable
        /// GetScopedVariableMap fills from the resolved frequency.
        /// </summary>
        public bool SupportsFrequency { get { return ParsedFqlContains("varFRQ"); } }

        public void SetTicker(string ticker)
        {
            Contract.Requires(ticker != null);
            // The null check still passes an empty string to the manager if contract checks are
            // not enforced at run time.
            ticker = ticker ?? string.Empty;
            DataSourceManager.SetTicker(ticker);
        }

        public string Ticker { get { return DataSourceManager.Ticker; } }


        /// <summary>
        /// Returns the FqlDataItemDescriptions replacing the formula indicated in the Y Item with the Transformed forumla of that item.
        /// If there is no transformations applied to the formula, this just returns GetRequestedFQLCode().  
        /// If there are transformations applied, this returns the new formula with the transformations substituted within.
        /// </summary>
        public FqlDataItemDefinitions GetFQLCode()
        {
            // Recomputes only while transformations are pending. The cache key is the current
            // transformation list plus the absolute Y formula, the same key
            // SetSeriesTransformations queued, and the new Y keeps the absolute definition's cache
            // time.
            if (_fqlNeedResolving)
            {
                var yAbs = GetAbsDefinition().FqlDataItem.Y;

                var transformations = _seriesTransformations;
                _transformedFqlCode = _transformedFqlCode.With(
                    y:
                        new FqlDataItemDefinition(
                            FormulaMetadataCacheManager.GetData(new FormulaDescriptor(transformations, yAbs.FqlCode), false).FormulaWithTransformations, 
                            yAbs.CacheTime));

                _fqlNeedResolving = false;
            }

            return _transformedFqlCode;
        }

        /// <summary>
        /// Resolved from the state's service provider on every access, not stored in a field.
        /// </summary>
        private GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata.FormulaMetadata> FormulaMetadataCacheManager
            => _state.ServiceProvider.GetServiceOrThrow<GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata.FormulaMetadata>>();

        /// <summary>
        /// Returns the un-transformed fql with the built in BelreVo transformations included for a formula that has not yet been combined with other transformations determined saturation.
        /// </summary>
        /// <returns></returns>
        public string GetRelativeBaseFqlCode()
        {
            // Uses the same cache key as GetFQLCode but returns the relative base formula instead
            // of the formula with transformations merged in.
            var y = GetAbsDefinition().FqlDataItem.Y;
            return FormulaMetadataCacheManager.GetData(new FormulaDescriptor(_seriesTransformations, y.FqlCode), false).RelativeBaseFormula;
        }

        /// <summary>
        /// Gets the data item definition used for fetches.  May be needed to request updates for realtime componnents.
        /// </summary>
        /// <returns>The data item definition used for calculations</returns>
        public IDataItemDefinition GetAbsDefinition()
        {
            // Read from the current manager, so it changes whenever
            // SetNewDataItemsToDataSourceManager installs a new one.
            return DataSourceManager.AbsoluteDataItemDefinition;
        }

        public FqlDataItemDefinitions GetRequestedFQLCode()
        {
            // Returns FqlDataItemDefinitions.Empty until the manager has reported a substituted
            // formula.
            return _substitutedFqlCode;
        }

        public void SetSeriesTransformations(IReadOnlySeriesTransformationsList transformations)
        {
            // Marks the formula as stale before anything else, so the next GetFQLCode rebuilds Y
            // from the new transformations.
            _fqlNeedResolving = true;
            _seriesTransformations = transformations;

            // It's important that this override the previous DelegateFormula
            _transformedFqlCode = _transformedFqlCode.With(y: _transformedFqlCode.Y.With(fqlcode: string.Empty));

            // Queues the metadata job under the key that GetFQLCode and GetRelativeBaseFqlCode
            // read later, then passes the transformations on to the manager.
            FormulaMetadataCacheManager.QueueFetchJob(new FormulaDescriptor(transformations, GetAbsDefinition().FqlDataItem.Y.FqlCode), false);
            DataSourceManager.SetSeriesTransformations(transformations);
        }

        public event EventHandler<TransformationAppliedFqlUpdatedEventArgs> TransformationAppliedFqlItemUpdated;

        private void RaiseTransformationAppliedFqlItemUpdate(object sender, TransformationAppliedFqlUpdatedEventArgs args)
        {
            // Copies the delegate to a local before the null check so a handler removed between
            // the check and the call cannot cause a null invocation. The sender from the manager
            // is passed on unchanged.
            EventHandler<TransformationAppliedFqlUpdatedEventArgs> temp = TransformationAppliedFqlItemUpdated;
            if (temp != null)
            {
                temp(sender, args);
            }
        }

        public event EventHandler<SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated;

        private void RaiseSubstitutedFqlUpdated(object sender, SubstitutedFqlUpdatedEventArgs args)
        {
            // Same local-copy pattern as the transformation event; the manager's sender is
            // forwarded unchanged.
            EventHandler<SubstitutedFqlUpdatedEventArgs> temp = SubstitutedFqlItemUpdated;
            if (temp != null)
            {
                temp(sender, args);
            }
        }

        /// <summary>
        /// Sets the feilds on this series, assumes that the ticker verification is taken care of
        /// </summary>
        /// <param name="xField">The field to set x to</param>
        /// <param name="yField">The feild to set y to</param>
        public void SetFieldName(string xField, string yField)
        {
            // Works only when the absolute definition is a concrete DataItemDefinition; for any
            // other implementation the call returns without changing anything.
            var dataItemDefinition = DataSourceManager.AbsoluteDataItemDefinition as DataItemDefinition;
            if (dataItemDefinition == null)
            {
                return;
            }

            // Only the real-time fields are replaced; the FQL and intraday items are taken from
            // the current definition.
            var rt = new RealTimeDataItemDefinitions(xField, yField);

            SetNewDataItemsToDataSourceManager(dataItemDefinition.FqlDataItem, rt, dataItemDefinition.IntradayDataItem);
        }

        private void SetNewDataItemsToDataSourceManager(FqlDataItemDefinitions fql, RealTimeDataItemDefinitions rt,
            IntradayDataItemDefinitions ts)
        {
            Contract.Requires(DataSourceManager != null);
            Contract.Requires(fql != null);
            Contract.Requires(rt != null);

            // Ticker, intraday transformations, types, id and the ticker flag are read from the
            // old manager first, because assigning DataSourceManager below disposes it.
            string ticker = DataSourceManager.Ticker;
            IEnumerable<IIntradayTransformation> intradayTransformations = DataSourceManager.IntradayTransformations;
            DataTypes datatypes = DataSourceManager.AbsoluteDataItemDefinition.Types;
            string currentDataItemId = DataSourceManager.AbsoluteDataItemDefinition.DataItemId;
            bool needsTicker = DataSourceManager.AbsoluteDataItemDefinition.NeedsTicker;

            IDataSourceManagerFactory factory = _state.GetDataSourceManagerFactory();
            // The replacement is built from the captured values and the new FQL, real-time and
            // intraday items; then the ticker and intraday transformations are restored on the new
            // manager.
            DataSourceManager =
                factory.CreateDataSourceManager(this,
                    new DataItemDefinition(currentDataItemId, fql, rt, ts, datatypes, needsTicker, false));
            DataSourceManager.SetTicker(ticker);
            DataSourceManager.ApplyIntradayTransformation(intradayTransformations);
        }

        /// <summary>
        /// Whether the series has been toggled out of the Data Grid with checkbox or some other user gesture
        /// Starting a drawtype does not count.
        /// </summary>
        public bool IsForcedOutOfDataGrid
        {
            get
            {
                return _isForcedOutOfDataGrid;
            }
            set
            {
                _isForcedOutOfDataGrid = value;
            }
        }

        /// <summary>
        /// Only determines validity as far as the state of the current object. 
        /// </summary>
        private bool isDataRequestValid()
        {
            // A series that needs a ticker is not valid until one is set on the manager.
            if (NeedsTicker && String.IsNullOrEmpty(DataSourceManager.Ticker))
            {
                return false;
            }

            // Only composite series add a condition: their primary series must be valid. With no
            // series parent, or a non-composite one, the request is valid.
            var parent = GetSeriesParent() as ICS_CompSeries;
            return parent == null || parent.IsBasedOnValidPrimarySeries();
        }

        public void ReplaceAllDataPoints(IEnumerable<DataPoint> dataPoints)
        {
            // Goes through the same handler as manager updates. DataTypes is null here, so the
            // None-type check in OnDataSourceUpdated is skipped; the axis is recalculated after
            // the handler has added the points.
            var args = new DataSourceUpdatedEventArgs(DataSourceUpdatedType.ReplaceAll, null, dataPoints);
            OnDataSourceUpdated(this, args);
            XAxis.Recalculate();
        }

        public IXAxis XAxis
        {
            get;
            private set;
        }

        public IEnumerable<DataPoint> GetScaledDataPoints()
        {
            // Every point in the bucket is passed through the current X axis, which maps it to
            // drawing coordinates.
            var result = XAxis.TranslatePoints(GetUnscaledDataPoints());

            Contract.Ensures(result != null);
            return result;
        }

        public IEnumerable<DataPoint> GetScaledDataPointsStartingAt(DataPoint dataPoint)
        {
            Contract.Requires(dataPoint != null, "dataPoint !=  null");

            // Compares X values with object.Equals, so boxed values match by value. It starts at
            // the first match; for X values 1, 2, 3 and a point with X 2 it yields the points at 2
            // and 3, and with no match it yields nothing.
            return GetScaledDataPoints().SkipWhile(dp => !Equals(dp.X.Value, dataPoint.X.Value));
        }

        public DataPoint GetScaledDataPointAt(int index)
        {
            // ElementAtOrDefault gives null for a negative index or one past the end, and then
            // null is returned without using the axis.
            var dp = GetUnScaledDataPointAt(index);
            if (dp == null) { return null; }

            return XAxis.TranslatePoint(dp);
        }

        /// <summary>
        /// Accessing the unscaled data points of a series
        /// </summary>
        /// <returns>Generator for all unscaled data points</returns> 
        /// <remarks>Do not store the enumerator, retrieve again</remarks>
        public IEnumerable<DataPoint> GetUnscaledDataPoints()
        {
            // Returns the bucket object itself, so each enumeration reflects whatever the bucket
            // holds at that moment.
            return _dataBucket;
        }

        public IEnumerable<DataPoint> GetUnscaledDataPointsStartingAt(DataPoint dataPoint)
        {
            Contract.Requires(dataPoint != null, "dataPoint != null");
            // Same matching rule as the scaled variant, but the points are not translated through
            // the axis.
            return _dataBucket.SkipWhile(dp => !Equals(dp.X.Value, dataPoint.X.Value));
        }

        public DataPoint GetUnScaledDataPointAt(int index)
        {
            return _dataBucket.ElementAtOrDefault(index);
        }

        public IEnumerable<DataPoint> GetFriendlyNamedDataPoints()
        {
            // Lets the axis supply display names for the stored points.
            return XAxis.GetFriendlyNames(_dataBucket);
        }

        /// <summary>
        /// Retrieves a scaled data point by index
        /// </summary>
        /// <param name="index">The index to retrieve the DataPoint</param>
        /// <returns>A DataPoint containing through TranslatePoints which will point to the correct x coordinate for ease of drawing</returns>
        /// <remarks>Do not store the enumerator, retrieve again</remarks>
        public IEnumerable<DataPoint> GetScaledDataPointsFromIndex(int index)
        {
            // This returns bucket points translated through the X axis.
            Contract.Requires(index >= 0, "index >= 0");
            // Skip yields an empty sequence when index is at or past the end of the bucket.
            var items = XAxis.TranslatePoints(_dataBucket.Skip(index));
            return items;
        }

        #region Queries for axis to use

        /// <summary>
        /// If last data was invalid
        /// </summary>
        /// <returns></returns>
        public bool HasValidData()
        {
            // Reflects only the most recent data the bucket received.
            return !_dataBucket.IsCurrentDataInvalid;
        }

        public bool IsDataNaList()
        {
            return _dataBucket.IsDataNaList;
        }
        #endregion

        #region Fetcher Methods

        public TernarySearchTree<string> GetScopedVariableMap()
        {
            // Wraps the merged variables for this object's series parent, or the chart and plot
            // variables alone when there is no series.
            return new TernarySearchTree<string>(false, GetScopedVariableMap(GetSeriesParent()));
        }

        private IDictionary<string, string> GetScopedVariableMap(ICS_Series series)
        {
            // Copies the chart's variable list into a new dictionary, so the changes below never
            // touch the chart's own list.
            IDictionary<string, string> variables = new Dictionary<string, string>(_state.GetVarList());
            ICS_Plot parent = GetPlotParent();
            if (parent != null)
            {
                // See the method for why this is needed.
                foreach (var kv in parent.GetScopedVaribles())
                {
                    // Plot-scoped values override chart values with the same key.
                    variables[kv.Key] = kv.Value;
                }
            }

            if (series != null)
            {
                // Data variables
                if (series.SupportsCompositeWeightings)
                {
                    variables["varWGT"] = series.CompositeWeightings.ToFqlValue();
                }

                if (series.SupportsCompositeReturns)
                {
                    variables["varRET"] = series.CompositeReturns.ToFqlValue();
                }


                // Series overrides are applied after the composite weighting and return variables,
                // so an override with the same key replaces them.
                foreach (var pair in series.GetFqlVariableOverrides())
                {
                    variables[pair.Key] = pair.Value;
                }

                // technical parameter variables
                foreach (var pair in series.TechnicalParametersManager.GetParameterList())
                {
                    // Dictionary.Add throws ArgumentException if a technical parameter's key is
                    // already present, unlike the indexer writes around it.
                    variables.Add(pair);
                }

                // Series data
                variables["varID"] = series.Ticker;

                FrequencySetting freq = GetResolvedFreq();
                //  make sure that it is put into the variable system with the chart freq and that there will not be time1 problems
                if (!freq.ResolvedId.Equals(variables["varFRQ"]))
                {
                    variables["varFRQ"] = freq.ResolvedId;
                }

                // The start date is adjusted against the series' resolved end date before being
                // passed as varSD.
                variables["varSD"] = ChartBasicObjects.Data.Utilities.AdjustStartDate(series.StartDate.GetResolvedCRD(),
                    series.EndDate.GetResolvedCRD());
            }

            return variables;
        }

        private FrequencySetting GetResolvedFreq()
        {
            // A setting of Automatic is replaced by the state's automatic frequency; any other
            // setting is returned as it is.
            FrequencySetting freq = Frequency;

            if (freq == FrequencySetting.Automatic)
            {
                freq = _state.GetAutomaticFrequency();
            }
            return freq;
        }

        private void RequestUpdateImpl(DataRequestGroup fqlRequests, DataSourceParameter pars)
        {
            Contract.Requires(fqlRequests != null, "fqlRequests != null");

            if (pars == null)
            {
                // With no parameters supplied, dates, frequency, currency, variables and colors
                // are built from the series parent or the chart.
                pars = GenerateDataSourceParameter();
            }

            // The bucket is cleared before the validity check, so an invalid request still leaves
            // the series with no points until ProcessUpdate fills in the NA point.
            _dataBucket.Clear();

            // Label requests are added even when the data request is skipped below, so labels
            // still resolve for an invalid series.
            RequestLabelUpdates(Descriptor.ChartInfo, fqlRequests, pars);

            if (!isDataRequestValid())
            {
                return;
            }
            if (!NeedsTicker) // ticker was set till we know that we do not need it, this is just the defensive coding.
            {
                // Series that need no ticker are fetched with an empty ticker.
                DataSourceManager.SetTicker(string.Empty);
            }
            DataSourceManager.RequestUpdate(fqlRequests, pars);
        }

        private DataSourceParameter GenerateDataSourceParameter()
        {
            FrequencySetting freq = GetResolvedFreq();

            ICS_Series series = GetSeriesParent();
            ContextRelativeDate startDate;
            ContextRelativeDate endDate;
            string currencyResolver;
            ColorParameters colorParameters;
            // Without a series parent the chart-wide dates and currency resolver are used, and
            // colors fall back to ColorParameters.Nill.
            if (series == null)
            {
                //Do chartwide
                startDate = _state.StartDate;
                endDate = _state.EndDate;
                currencyResolver = _state.GetIcsChart().CurrencyResolver.FetchCurrency;
                colorParameters = ColorParameters.Nill;
            }
            else
            {
                startDate = series.StartDate.GetResolvedCRD();
                endDate = series.EndDate.GetResolvedCRD();
                currencyResolver = series.CurrencyResolver.FetchCurrency;
                colorParameters = series.ColorSetting.GetTransformationParameters(series.ActiveDrawStyle);
            }

            var seriesScopedVariables = GetScopedVariableMap(series);
            var icsChart = _state.GetIcsChart();
            return new DataSourceParameter(startDate, endDate, freq, currencyResolver,
                seriesScopedVariables, icsChart.GetDataMapping(true), icsChart.FillEmptyBins, colorParameters);
        }

        private void RequestLabelUpdates(FdsChartInfo chartInfo, DataRequestGroup fqlRequests, DataSourceParameter para)
        {
            // Labels first get their text with the variables substituted; labels that need
            // fetching are then requested and replaced in ProcessLabelUpdates.
            X.Label = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(para.Variables, chartInfo.XLabel.Label);
            Y.Label = ChartBasicObjects.Data.Utilities.ResolveFqlFAndSubstituteVaribles(para.Variables, chartInfo.YLabel.Label);

            if (chartInfo.XLabel.IsFqlFetchable)
            {
                fqlRequests.AddRequest(GenerateFqlLabelRequest(chartInfo.XLabel));
            }

            if (chartInfo.YLabel.IsFqlFetchable)
            {
                fqlRequests.AddRequest(GenerateFqlLabelRequest(chartInfo.YLabel));
            }
        }

        private void ProcessLabelUpdates(DataRequestGroup fqlRequests)
        {
            if (Descriptor.ChartInfo.XLabel.IsFqlFetchable)
            {
                IList<object> xResult = null;
                // The lookup key is rebuilt from the same label info used in RequestLabelUpdates,
                // with an empty ticker and the label text.
                if (fqlRequests.TryGetResult(GenerateFqlLabelRequest(Descriptor.ChartInfo.XLabel), out xResult))
                {
                    // Only the first result is used; a missing or non-string result gives an empty
                    // label.
                    string result = xResult.FirstOrDefault() as string ?? String.Empty;
                    X.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, result);
                    X.Label = result;
                }
            }
            if (Descriptor.ChartInfo.YLabel.IsFqlFetchable)
            {
                IList<object> yResult = null;
                if (fqlRequests.TryGetResult(GenerateFqlLabelRequest(Descriptor.ChartInfo.YLabel), out yResult))
                {
                    string result = yResult.FirstOrDefault() as string ?? String.Empty;
                    Y.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Label, result);
                    Y.Label = result;
                }
            }
        }

        private static FqlRequest GenerateFqlLabelRequest(DataSourceLabelInfo labelInfo)
        {
            Contract.Requires(labelInfo.IsFqlFetchable);
            // Label requests carry no ticker; the label text itself is sent as the formula.
            return new FqlRequest(string.Empty, labelInfo.Label);
        }

        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            // A null parameter makes RequestUpdateImpl generate the parameters from the current
            // state.
            RequestUpdate(updateChildren, fqlRequests, null);
        }

        public void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests, DataSourceParameter pars)
        {
            Contract.Requires(fqlRequests != null, "fqlRequests != null");

            // The data and label requests are added first, then the X and Y attribute requests,
            // all into the same group.
            RequestUpdateImpl(fqlRequests, pars);

            RequestAttributePropsUpdate(fqlRequests, false);
        }

        /// <summary>
        /// Called in certain circ.u.mstances to run a fetch outside the normal fetch/process cycle
        /// </summary>
        /// <param name="fqlRequests">the fetch request this series should process</param>
        public virtual void RunStandaloneUpdate(DataRequestGroup fqlRequests)
        {
            Contract.Requires(fqlRequests != null, "fqlRequests != null");

            // Unlike RequestUpdateImpl, this does not clear the bucket or request labels; it only
            // checks validity before handing the group to the manager.
            if (!isDataRequestValid())
            {
                return;
            }
            DataSourceManager.ProcessStandaloneUpdate(fqlRequests);
        }

        private void ProcessUpdateImpl(DataRequestGroup fqlRequests)
        {
            if (!isDataRequestValid())
            {
                // An invalid series replaces all its points with one NA point, typed from the
                // absolute definition, so the chart receives an NA result instead of old data.
                OnDataSourceUpdated(this, new DataSourceUpdatedEventArgs(DataSourceUpdatedType.ReplaceAll, GetAbsDefinition().Types, new List<DataPoint>()
                {
                  new DataPoint((string)NA.Val, (float)NA.Val)
                }));
                return;
            }

            DataSourceManager.ProcessUpdate(fqlRequests);
            // Labels are read back only on the valid path; the NA path returns before this.
            ProcessLabelUpdates(fqlRequests);
        }
        #endregion

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            Contract.Requires(fqlRequests != null, "fqlRequests != null");

            ProcessUpdateImpl(fqlRequests);

            // Attribute results are processed whether or not the data part was valid.
            ProcessAttributePropsUpdate(fqlRequests, false);
        }

        public void DisconnectFromDataSource()
        {
            DataSourceManager.CancelAllRealTimeSubscriptions();
        }

        public void ApplyIntradayTransformations(IEnumerable<IIntradayTransformation> trans)
        {
            Contract.Requires(trans != null, "trans != null");

            DataSourceManager.ApplyIntradayTransformation(trans);
        }

        public ICS_Plot GetPlotParent()
        {
            // Walks up the parent chain until it reaches an ICS_Plot or runs out of parents;
            // unlike GetSeriesParent, the result is not cached.
            ICS_Object parent = Parent;

            var icsp = parent as ICS_Plot;

            while ((parent != null) && (icsp == null))
            {
                parent = parent.Parent;
                icsp = parent as ICS_Plot;
            }
            if (icsp != null)
            {
                return icsp;
            }

            return null;
        }


        #region ALVATECChart Api Wrapper functions
        /// <summary>
        /// Read from the bucket's current data types, so the flags change when a ReplaceAll brings
        /// new types.
        /// </summary>
        public BelreVo.Interop.WelleDorUnicode.AddFlags XFlags { get { return _dataBucket.DataTypes.X.GetAttribute<FdsChartAddFlagAttribute>().Flag; } }
        public BelreVo.Interop.WelleDorUnicode.AddFlags YFlags { get { return _dataBucket.DataTypes.Y.GetAttribute<FdsChartAddFlagAttribute>().Flag; } }

        #endregion

        #region Queries for chart to use

        #region X only
        public DataType GetXDataType()
        {
            return _dataBucket.DataTypes.X;
        }
        #endregion

        #region Y only
        public DataType GetYDataType()
        {
            return _dataBucket.DataTypes.Y;
        }
        #endregion

        public DataTypes GetDataTypes()
        {
            var result = _dataBucket.DataTypes;
            Contract.Ensures(result != null, "Contract.Result<DataTypes>()!=null");
            return result;
        }

        public void RequestAuditabiltyUpdate(DataRequestGroup fqlRequests)
        {
            Contract.Requires(fqlRequests != null, "fqlRequests != null");
            // No request is added when CreateIsAuditableFqlRequest returns null, for example when
            // the substituted formula is not valid yet.
            FqlRequest fqlRequest = CreateIsAuditableFqlRequest();

            if (fqlRequest != null)
            {
                fqlRequests.AddRequest(fqlRequest);
            }
        }

        public bool IsAuditable(DataRequestGroup fqlRequests)
        {
            Contract.Requires(fqlRequests != null, "fqlRequests != null");

            FqlRequest fqlRequest = CreateIsAuditableFqlRequest();

            // Must be given the same group after it has run, since the result is looked up by an
            // identical request; without a request the answer is false.
            return fqlRequest != null
                ? (fqlRequests.GetResult(fqlRequest) as IList<object>).FirstOrDefault().Convert<int>().HasIsavReturnedTrue()
                : false;
        }

        private FqlRequest CreateIsAuditableFqlRequest()
        {
            // A request is built only when the substituted formula is valid and either no ticker
            // is needed or one is set.
            return _substitutedFqlCode.IsValid && (NeedsTicker == false || !String.IsNullOrEmpty(DataSourceManager.Ticker))
                       ? new FqlRequest(DataSourceManager.Ticker,
                            _substitutedFqlCode.Y.FqlCode.GetCanAuditFormula())
                       : null;
        }

        public string GetAuditLink(int index)
        {
            var request = new DataRequestGroup();
            var singleRequest = new FqlRequest(DataSourceManager.Ticker,
            _substitutedFqlCode.Y.FqlCode.GetAuditLinkFormula(index));
            request.AddRequest(singleRequest);
            // Runs a synchronous fetch of its own through the state's data fetcher, not through
            // the shared request cycle.
            _state.DataFetcher.Execute(request);
            object link = (request.GetResult(singleRequest) as IList<object>).FirstOrDefault();

            // A null or NA result gives NA; any other result is returned as its string form.
            return link == null || link == NA.Val ? NA.Val : link.ToString();
        }

        private string ResolveFrequencyForAlvatecChart()
        {
            FrequencySetting freq = Frequency;

            if (freq.IsAutomatic())
            {
                // It is important to note that only financial charts will get here.
                IFrequencyService freqService = _state.ServiceProvider.GetServiceOrThrow<IFrequencyService>();
                // The date range is wrapped in a Lazy, so ComputeCurrentDateRange runs only if the
                // frequency service reads it.
                freq = freqService.ResolveAutomaticFrequency(Frequency,
                    new Lazy<DateSpan>(_state.GetIcsChart().ComputeCurrentDateRange),
                    _state.GetAutomaticFrequency());
            }

            if (freq.Type == FrequencyType.Intraday)
            {
                // Intraday settings are written as the number from IntradayFrequencyInSeconds, as
                // a string.
                return NaConvert.Convert<string>(IntradayFrequencyInSeconds(freq));
            }

            string ret = FdsChartUtilities.GetFdsChartFrequency(freq.ResolvedId);
            if (!string.IsNullOrEmpty(ret))
            {
                return ret;
            }

            // When no chart frequency maps to the resolved id, the stored Frequency's ResolvedId
            // is returned.
            return Frequency.ResolvedId;
        }

        private int IntradayFrequencyInSeconds(FrequencySetting freq)
        {
            // Ticks give 1, seconds give the interval, minutes give 100 times the interval and
            // hours 10000 times it; for example, 15 minutes gives 1500 and 2 hours gives 20000.
            // The checked multiplications throw OverflowException on overflow, and any other unit
            // throws NotImplementedException.
            Contract.Requires(freq.Type == FrequencyType.Intraday, "freq.Type == FrequencyType.Intraday");

            if (freq.FreqUnit == FrequencyUnit.Ticks)
            {
                return 1;
            }
            if (freq.FreqUnit == FrequencyUnit.Seconds)
            {
                return freq.Interval;
            }
            if (freq.FreqUnit == FrequencyUnit.Minutes)
            {
                return checked(100 * freq.Interval);
            }
            if (freq.FreqUnit == FrequencyUnit.Hours)
            {
                return checked(10000 * freq.Interval);
            }
            throw new NotImplementedException("Unkown frequency unit");
        }

        public ICS_Series GetSeriesParent()
        {
            // Once found, the series ancestor is kept and returned without walking the tree again;
            // a null result is not kept, so the walk runs again on the next call.
            if (_seriesParent != null)
            {
                return _seriesParent;
            }
            ICS_Object op = this;
            do
            {
                // At the root op becomes null, the cast gives null and the loop ends with null.
                op = op.Parent;
                var series = op as ICS_Series;
                if (series != null)
                {
                    _seriesParent = series;
                    return series;
                }
            } while (op != null);
            return null;
        }

        internal string GetRelativeCalcMethod()
        {
            // Empty when there is no series parent or its direct parent is not a plot.
            ICS_Series seriesParent = GetSeriesParent();
            if (seriesParent != null)
            {
                var plotParent = seriesParent.Parent as ICS_Plot;
                if (plotParent == null)
                {
                    return string.Empty;
                }
                return plotParent.EffectiveDataModeInfo.RelativeInfo.GetCalcMethod();
            }
            return string.Empty;
        }

        /// <summary>
        /// Returns true with the index value from the series' plot, or from the price chart's
        /// default plot when the series sits directly on the chart; otherwise it returns false with
        /// NA.
        /// </summary>
        internal bool GetIndexCalculationValue(out double indexValue)
        {
            if (GetSeriesParent() != null)
            {
                var plotParent = GetSeriesParent().Parent as ICS_Plot;
                if (plotParent == null)
                {
                    // This particular
                    // situation only occurs when we have a series hanging directly off the chart, which
                    // should only ever be one of the simple charting layout plugins (which are "price charts").
                    // When this happens, we just ask the default plot for its indexvalue
                    var priceChart = _state.GetIcsChart() as ICS_PriceChart;
                    if (priceChart != null)
                    {
                        // there really should only be a series on the default plot
                        Debug.Assert(priceChart.DefaultPlot.Series.Contains(GetSeriesParent()));
                        indexValue = priceChart.DefaultPlot.EffectiveCalculatedIndexValue;
                        return true;
                    }
                    else
                    {
                        indexValue = NA.Val;
                        return false;
                    }
                }
                indexValue = plotParent.EffectiveCalculatedIndexValue;
                return true;
            }
            indexValue = NA.Val;
            return false;
        }

        internal bool GetIndexDate(out ContextRelativeDate indexDate)
        {
            ICS_Series seriesParent = GetSeriesParent();
            if (seriesParent != null)
            {
                // The series parent supplies the date; without one the result is false and the
                // default date.
                return seriesParent.GetIndexDate(out indexDate);
            }
            indexDate = ContextRelativeDate.Default;
            return false;
        }
        #endregion

        #region Authored Here
        protected void AssignOrRemoveEventsFromDataSourceManager(bool add)
        {
            // Works through the DataSourceManager property, so it acts on whichever manager is
            // current; the setter relies on this by removing handlers before it swaps managers.
            if (add)
            {
                DataSourceManager.SubstitutedFqlItemUpdated += OnSubstitutedFqlItemUpdated;
                DataSourceManager.TransformationAppliedFqlItemUpdated += OnTransformationAppliedFqlItemUpdated;
                DataSourceManager.DataSourceUpdated += OnDataSourceUpdated;
            }
            else
            {
                DataSourceManager.SubstitutedFqlItemUpdated -= OnSubstitutedFqlItemUpdated;
                DataSourceManager.TransformationAppliedFqlItemUpdated -= OnTransformationAppliedFqlItemUpdated;
                DataSourceManager.DataSourceUpdated -= OnDataSourceUpdated;
            }
        }

        private void OnTransformationAppliedFqlItemUpdated(object sender,
            TransformationAppliedFqlUpdatedEventArgs args)
        {
            // Replaces the whole transformed formula with the manager's version; _fqlNeedResolving
            // is left as it is, so a pending rebuild in GetFQLCode still runs.
            _transformedFqlCode = args.TransformedFqlItem;
            RaiseTransformationAppliedFqlItemUpdate(sender, args);
        }

        private void OnSubstitutedFqlItemUpdated(object sender, SubstitutedFqlUpdatedEventArgs args)
        {
            // This is the only place the substituted formula changes after construction.
            _substitutedFqlCode = args.SubstitutedFqlItem;
            RaiseSubstitutedFqlUpdated(sender, args);
        }

        private void OnDataSourceUpdated(object sender, DataSourceUpdatedEventArgs args)
        {
            // Ignore updates where X or Y has no data type
            if (args.DataTypes != null)
            {
                if (args.DataTypes.X == DataType.None || args.DataTypes.Y == DataType.None)
                {
                    return;
                }
            }

            int startIndex;
            DataOperationType operationType;

            DataSourceUpdatedType updateType = args.UpdateType;
            // Each update type calls the matching bucket method, which returns the index of the
            // first changed point, and passes the new points to the X axis; only ReplaceAll is
            // reported as a Replace operation, the others as a Merge.
            switch (updateType)
            {
                case DataSourceUpdatedType.ReplaceLast:
                    startIndex = _dataBucket.ReplaceLast(args.Data);
                    XAxis.AddPoints(args.Data);
                    operationType = DataOperationType.Merge;
                    break;
                case DataSourceUpdatedType.MergeInto:
                    startIndex = _dataBucket.MergeInto(args.Data);
                    XAxis.AddPoints(args.Data);
                    operationType = DataOperationType.Merge;
                    break;
                case DataSourceUpdatedType.UpdateExistingPoints:
                    startIndex = _dataBucket.UpdateExistingPoints(args.Data);
                    XAxis.AddPoints(args.Data);
                    operationType = DataOperationType.Merge;
                    break;
                case DataSourceUpdatedType.ReplaceAll:
                    startIndex = _dataBucket.ReplaceAll(args.Data, args.DataTypes);
                    operationType = DataOperationType.Replace;
                    XAxis.AddPoints(args.Data);
                    break;
                case DataSourceUpdatedType.Append:
                    startIndex = _dataBucket.AppendDateTimeData(args.Data);
                    XAxis.AddPoints(args.Data);
                    operationType = DataOperationType.Merge;
                    break;
                default:
                    throw new NotImplementedException(args.UpdateType.ToString());
            }

            // A negative start index means nothing changed, so no event is raised; the axis has
            // already been given the points.
            if (startIndex < 0)
            {
                return; // If empty, return, the data is empty...
            }

            // check the size after merging to fix the series height
            // if the series was resized, replace everything
            if (_dataBucket.ResizeIfNeeded())
            {
                startIndex = 0;
                operationType = DataOperationType.Replace;
            }

            var eventArgs = new DataPointsChangedEventArgs(operationType, startIndex);
            RaiseDataPointsChanged(eventArgs);
        }

        private void RaiseDataPointsChanged(DataPointsChangedEventArgs args)
        {
            _dataPointsChanged.Invoke(this, args);
        }

        internal List<ChartAttribute> ClearAllAttributesProperties(bool clearChildren)
        {
            // Y attributes come first in the returned list, then X.
            var removedAttributes = new List<ChartAttribute>();
            removedAttributes.AddRange(Y.ObjectAttributes.ClearAllAttributes());
            removedAttributes.AddRange(X.ObjectAttributes.ClearAllAttributes());
            return removedAttributes;
        }

        internal List<ICS_Object> GetPropertyReferencedObjects(FdsChartProperty property)
        {
            var obj = new List<ICS_Object>();
            // Returns a list containing this object when either dimension references the property,
            // and an empty list otherwise.
            if (Y.ObjectAttributes.IsPropertyReferenced(property) || X.ObjectAttributes.IsPropertyReferenced(property))
            {
                obj.Add(this);
            }

            return obj;
        }

        internal override void ProcessAttributePropsUpdate(DataRequestGroup fqlRequests, bool updateChildren)
        {
            // The X and Y dimensions are the only attribute holders here, so updateChildren has no
            // effect.
            ProcessAttributePropsUpdateHelper(fqlRequests);
        }

        internal void ProcessAttributePropsUpdateHelper(DataRequestGroup fqlRequests)
        {
            // Reads back the results requested by RequestAttributePropsUpdate from the same group.
            Y.ObjectAttributes.ProcessUpdate(fqlRequests);
            X.ObjectAttributes.ProcessUpdate(fqlRequests);
        }


        internal void ReparseProperties()
        {
            Y.ObjectAttributes.ReparseProperties();
            X.ObjectAttributes.ReparseProperties();
        }

        internal void ReplaceV1CompSeriesPropertiesWithV2()
        {
            Y.ObjectAttributes.ReplaceV1CompSeriesPropertiesWithV2();
            X.ObjectAttributes.ReplaceV1CompSeriesPropertiesWithV2();
        }

        internal override void RequestAttributePropsUpdate(DataRequestGroup fqlRequests, bool updateChildren)
        {
            // Adds attribute requests for Y then X; the matching results are read in
            // ProcessAttributePropsUpdateHelper.
            Y.ObjectAttributes.RequestUpdate(fqlRequests);
            X.ObjectAttributes.RequestUpdate(fqlRequests);
        }
        #endregion

        public FrequencySetting Frequency
        {
            get { return _frequency; }
            // Set only within this class: by UpdateIndividualFrequency and by the initializer in
            // With.
            private set
            {
                _frequency = value;
            }
        }

        public override void UpdateIndividualFrequency(FrequencySetting newFreq)
        {
            // A repeated fixed frequency is skipped; Automatic always passes, because its resolved
            // value can change with the chart's date range and automatic setting.
            if ((!newFreq.IsAutomatic()) && (newFreq == Frequency))
            {
                return;
            }

            Frequency = newFreq;
            // The frequency is resolved separately for each dimension, and both get the same
            // frequency attribute.
            Y.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Frequency, ResolveFrequencyForAlvatecChart());
            X.ObjectAttributes.ChangeUserAttribute(FdsChartConstants.Frequency, ResolveFrequencyForAlvatecChart());
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Repeated calls do nothing; the manager is disposed only on the Dispose(true) path,
            // and the flag is set either way.
            if (_disposed)
            {
                return;
            }

            if (disposing)
            {
                if (_dataSourceManager != null)
                {
                    _dataSourceManager.Dispose();
                }
            }
            _disposed = true;
        }

        /// <summary>
        /// Names under which the constructor registers the X and Y observable properties.
        /// </summary>
        public static readonly string XPropertyName = "X";
        public static readonly string YPropertyName = "Y";
    }
}
