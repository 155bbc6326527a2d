/*
 * Exposes one chart series model object (ICS_Series) to UI-side code as a proxy. Values flow one
 * way through bound and transformed properties that the constructor creates over the model, so
 * readers see plain getters. Changes flow the other way as tasks that ProxyHelper or the
 * Coordinator runs on the model thread; many of them then call SetChartDirty on the series, and
 * the frequency and currency setters do so only when the value actually changed. Model events are
 * re-raised from this proxy on the UI thread through weak-aware events. Annotation menu info is
 * the one value held locally: a model-thread fetch seeds it and OnAnnotationMenuInfoChanged later
 * replaces it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Proxy for a single ICS_Series, built with the coordinator that owns the model and UI threads
    /// and the factory that maps related model objects to their proxies.
    /// </summary>
    public class SeriesProxy : ModelProxy
    {
        /// <summary>
        /// The constructor passes this one name as both the proxy property name and the model
        /// property name for the auto color index binding.
        /// </summary>
        public const string SeriesAutoColorIndexPropertyName = "SeriesAutoColorIndex";

        /// <summary>
        /// Names under which this proxy registers its bound and transformed properties, so other
        /// code can match property notifications against them.
        /// </summary>
        public static readonly string ParentPropertyName = "Parent";
        public static readonly string SeriesGroupPropertyName = "SeriesGroup";
        public static readonly string SeriesNumberPropertyName = "SeriesNumber";
        public static readonly string DescriptionPropertyName = "Description";
        public static readonly string LabelPropertyName = "Label";
        public static readonly string SeriesMenuInfoPropertyName = "SeriesMenuInfo";
        public static readonly string AnnotationMenuInfoPropertyName = "AnnotationMenuInfo";
        public static readonly string FrequencyPropertyName = "Frequency";
        public static readonly string IsIndexablePropertyName = "IsIndexable";
        public static readonly string IsRelablePropertyName = "IsRelable";
        public static readonly string IsHideInRelAndIndPropertyName = "IsHideInRelAndInd";
        public static readonly string IsComparablePropertyName = "IsComparable";
        
        /// <summary>
        /// The wrapped model series; every read and write in this class goes through it, and writes
        /// are scheduled onto the model thread.
        /// </summary>
        private readonly ICS_Series _series;
        /// <summary>
        /// Maps the model parent to its proxy through ParentToProxy; the value is null when the
        /// parent is neither a plot nor a series.
        /// </summary>
        private readonly TransformedProperty<ICS_Object, ModelProxy> _parent;
        /// <summary>
        /// Read once from the series in the constructor and never refreshed, unlike the bound
        /// properties.
        /// </summary>
        private readonly string _name;

        public ModelProxy Parent
        {
            get { return _parent.Value; }
        }

        public string Name
        {
            get { return _name; }
        }

        #region Events

        /// <summary>
        /// Obtained from the proxy factory for the series' technical parameter manager when this
        /// proxy is constructed.
        /// </summary>
        public readonly SeriesTechnicalParameterManagerProxy SeriesTechnicalParameterManager;

        /// <summary>
        /// The public event accessors only add and remove handlers here; the private Raise methods
        /// invoke it after moving onto the UI thread.
        /// </summary>
        private readonly WeakAwareEvent<EventArgs> _reconcileDataAttributesRequested;
        public event EventHandler<EventArgs> ReconcileDataAttributesRequested 
        { 
            add{_reconcileDataAttributesRequested.Add(value);}
            remove {_reconcileDataAttributesRequested.Remove(value);} 
        }

        private readonly WeakAwareEvent<DrawStyleChangedEventArgs> _drawStyleChangeCompleted;
        public event EventHandler<DrawStyleChangedEventArgs> DrawStyleChangeCompleted
        {
            add { _drawStyleChangeCompleted.Add(value); }
            remove { _drawStyleChangeCompleted.Remove(value); }
        }

        private readonly WeakAwareEvent<SeriesDataPointsChangedEventArgs> _dataPointsChanged;
        public event EventHandler<SeriesDataPointsChangedEventArgs> DataPointsChanged
        {
            add { _dataPointsChanged.Add(value); }
            remove { _dataPointsChanged.Remove(value); }
        }

        #endregion
        
        #region Model Properties

        /// <summary>
        /// Read straight from the model on the calling thread rather than through a binding;
        /// SupportsCompositeReturns, SupportsCompositeWeightings, IsEditable and IsPlotEnumerable
        /// do the same.
        /// </summary>
        public bool SupportsSeriesColoringFramework
        {
            get { return _series.SupportsSeriesColoringFramework; }
        }

        private readonly BoundProperty<int> _seriesAutoColorIndex;
        public int SeriesAutoColorIndex
        {
            get { return _seriesAutoColorIndex.Value; }
        }

        private readonly BoundProperty<int> _seriesNumber;
        public int SeriesNumber
        {
            get { return _seriesNumber.Value; }
        }

        private readonly BoundProperty<int> _plotNumber;
        public int PlotNumber
        {
            get { return _plotNumber.Value; }
        }

        private readonly BoundProperty<string> _description;
        public string Description
        {
            get { return _description.Value; }
        }

        private readonly BoundProperty<string> _label;
        public string Label
        {
            get { return _label.Value; }
        }

        private readonly BoundProperty<int> _axisNum;
        public int AxisNum
        {
            get { return _axisNum.Value; }
        }

        private readonly BoundProperty<IList<FrequencyUnit>> _sourceFrequencies;
        public IList<FrequencyUnit> SourceFreqeuncies
        {
            get { return _sourceFrequencies.Value; }
        }

        private readonly BoundProperty<ConversionMethods> _conversionMethod;
        public ConversionMethods ConversionMethod
        {
            get { return _conversionMethod.Value; }
        }

        private readonly BoundProperty<DistributionMethods> _distributionMethod;
        public DistributionMethods DistributionMethod
        {
            get { return _distributionMethod.Value; }
        }

        private readonly BoundProperty<NAHandling> _naHandlingMethod;
        public NAHandling NAHandlingMethod
        {
            get { return _naHandlingMethod.Value; }
        }

        /// <summary>
        /// Chooses the value by the type argument alone. For example,
        /// GetResampleMethod&lt;DistributionMethods&gt;() returns DistributionMethod, while any
        /// type other than the first two, such as int, falls through to NAHandlingMethod.
        /// </summary>
        public Enum GetResampleMethod<T>()
        {
            Type type = typeof(T);

            if (type == typeof(ConversionMethods))
                return ConversionMethod;

            if (type == typeof(DistributionMethods))
                return DistributionMethod;

            return NAHandlingMethod;
        }

        /// <summary>
        /// Applies the resample method described by the passed-in enum.
        /// </summary>
        public Task ApplyResampleMethodAsync<T>(T value)
        {
            // The type test runs on the model thread inside the scheduled action, and the chart is
            // marked dirty after it completes.
            return ChartDirtyActionOnModelThread(() =>
            {
                // Dispatches on the runtime type of the value. Anything that is neither
                // ConversionMethods nor DistributionMethods is converted with Enum.ToObject as
                // NAHandling, and that call accepts only enum or integral values.
                if(value is ConversionMethods)
                    _series.ConversionMethod = (ConversionMethods)Enum.ToObject(typeof(ConversionMethods), value);
                else if(value is DistributionMethods)
                    _series.DistributionMethod = (DistributionMethods)Enum.ToObject(typeof(DistributionMethods), value);
                else
                    _series.NAHandlingMethod = (NAHandling)Enum.ToObject(typeof(NAHandling), value);
            });
        }

        private readonly BoundProperty<AxisType> _axis;
        public AxisType Axis
        {
            get { return _axis.Value; }
        }

        private readonly BoundProperty<SeriesMenuInfo> _seriesMenuInfo;
        public SeriesMenuInfo SeriesMenuInfo
        {
            get { return _seriesMenuInfo.Value; }
        }

        /// <summary>
        /// Not bound to the model. It is created with an empty set in the constructor, filled by
        /// SyncAnnotationMenuInfoAsync, and replaced by OnAnnotationMenuInfoChanged.
        /// </summary>
        private readonly ObservableProperty<HashSet<int>> _annotationMenuInfo;
        public HashSet<int> AnnotationMenuInfo
        {
            get { return _annotationMenuInfo.Value; }
            // Private so the set only changes through this class; each update assigns a new
            // HashSet instance rather than mutating the current one.
            private set { _annotationMenuInfo.Value = value; }
        }

        private readonly BoundProperty<IEnumerable<ColorSettingType>> _supportedColorSettingTypes;
        public IEnumerable<ColorSettingType> SupportedColorSettingTypes
        {
            get { return _supportedColorSettingTypes.Value; }
        }

        private readonly BoundProperty<string> _ticker;
        public string Ticker
        {
            get { return _ticker.Value; }
        }

        private readonly BoundProperty<ISeriesColorSetting> _colorSetting;
        public ISeriesColorSetting ColorSetting
        {
            get { return _colorSetting.Value; }
        }

        public Task SetColorAsync(ISeriesColorSetting colorSetting)
        {
            // The model assignment and the later SetChartDirty both happen through
            // ChartDirtyActionOnModelThread, in that order.
            return ChartDirtyActionOnModelThread(() =>
            {
                _series.ColorSetting = colorSetting;
            });
        }

        /// <summary>
        /// Exposes the resolver's DisplayCurrency string rather than the resolver itself.
        /// </summary>
        private readonly TransformedProperty<SeriesCurrencyResolver, string> _currency;
        public string Currency
        {
            get { return _currency.Value; }
        }

        private readonly BoundProperty<bool> _userCanModifyDataModeSettings;
        public bool UserCanModifyDataModeSettings
        {
            get { return _userCanModifyDataModeSettings.Value; }
        }

        private readonly BoundProperty<SeriesBehavior> _chartTypeOptions;
        public SeriesBehavior ChartTypeBehavior
        {
            get { return _chartTypeOptions.Value; }
        }

        public Task SetChartTypeOptionsAsync(SeriesBehavior opts)
        {
	        // Uses the non-dirtying path, so changing chart type options does not call
	        // SetChartDirty on the series.
	        return NonChartDirtyActionOnModelThread(() => _series.ChartTypeBehavior = opts);
        }

        private readonly BoundProperty<FrequencySetting> _frequency;
        public FrequencySetting Frequency
        {
            get { return _frequency.Value; }
        }

        private readonly BoundProperty<SeriesEndOfLineLabelsMode> _endOfLineLabels;
        public SeriesEndOfLineLabelsMode EndOfLineLabels
        {
            get { return _endOfLineLabels.Value; }
        }

        private readonly BoundProperty<bool> _isSeriesVisible;
        public bool IsSeriesVisible
        {
            get { return _isSeriesVisible.Value; }
        }

        /// <summary>
        /// Both date properties unwrap the resolver through its Date member.
        /// </summary>
        private readonly TransformedProperty<ContextRelativeDateResolver, ContextRelativeDate> _startDate;
        public ContextRelativeDate StartDate
        {
            get { return _startDate.Value; }
        }

        private readonly TransformedProperty<ContextRelativeDateResolver, ContextRelativeDate> _endDate;
        public ContextRelativeDate EndDate
        {
            get { return _endDate.Value; }
        }

        public Task SetStartDateAsync(ContextRelativeDate newDate)
        {
            // The date is set and UpdateChart runs inside one model-thread action, so the chart is
            // marked dirty only after both steps finish.
            return ChartDirtyActionOnModelThread(() =>
            {
                _series.SetStartDate(newDate);
                _series.UpdateChart();
            });
        }

        public Task SetEndDateAsync(ContextRelativeDate newDate)
        {
            return ChartDirtyActionOnModelThread(() =>
            {
                _series.SetEndDate(newDate);
                _series.UpdateChart();
            });
        }

        public Task SetEndOfLineLabelsAsync(EndOfLineLabelsType type)
        {
            // The chart type behavior must allow end-of-line label changes; the check runs on the
            // calling thread before anything is scheduled.
            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeEndOfLineLabel);

            return ChartDirtyActionOnModelThread(() => _series.SetSeriesEndOfLineLabelsMode(type));
        }

        /// <summary>
        /// Goes through SeriesGroupToProxy, so a series without a group yields null instead of a
        /// factory call.
        /// </summary>
        private readonly TransformedProperty<ICS_SeriesGroup, SeriesGroupProxy> _seriesGroup;
        public SeriesGroupProxy SeriesGroup 
        {
            get { return _seriesGroup.Value; }
        }

        private readonly BoundProperty<bool> _isComparable;
        public bool IsComparable
        {
            get { return _isComparable.Value; }
        }
        
        private readonly BoundProperty<CompositeWeightingOptions> _compositeWeightings;
        public CompositeWeightingOptions CompositeWeightings
        {
            get { return _compositeWeightings.Value; }
        }

        private readonly BoundProperty<CompositeReturnsOptions> _compositeReturns;
        public CompositeReturnsOptions CompositeReturns
        {
            get { return _compositeReturns.Value; }
        }
        
        private readonly BoundProperty<bool> _isRelable;
        public bool IsRelable
        {
            get { return _isRelable.Value; }
        }

        private readonly BoundProperty<bool> _isIndexable;
        public bool IsIndexable
        {
            get { return _isIndexable.Value; }
        }

        private readonly BoundProperty<bool> _isHideInRelAndInd;
        public bool IsHideInRelAndInd
        {
            get { return _isHideInRelAndInd.Value; }
        }

        public bool IsEditable
        {
            get { return _series.IsEditable; }
        }

        public bool IsPlotEnumerable
        {
            get { return _series.IsPlotEnumerable; }
        }

        /// <summary>
        /// Captured once at construction, like the name.
        /// </summary>
        private readonly bool _isReferencingSharedData;
        public bool IsReferencingSharedData
        {
            get { return _isReferencingSharedData; }
        }

        public Task SetFrequencyAsync(FrequencySetting frequency)
        {
            // Local flag shared by both delegates below; the action sets it and the dirty callback
            // reads it.
            bool setChartDirty = false;
            // This comparison, read on the calling thread, only decides whether to log the change;
            // the model change itself is decided again inside the action.
            if ( _series?.Frequency != frequency)
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
                    "SetSeriesFrequency", () => new
                    {
                        seriesName = _series.SeriesBehavior.Id,
                        currentFrequency = frequency.ShortDisplayDescription,
                        seriesFql = _series.GetYDataFqlForDecorating(),
                        parent = UsageLogging.GetSeriesChartParentPath(_series),
                        parentType = UsageLogging.GetSeriesChartParentType(_series),
                        isComparisonSeries = _series is ICS_CompSeries
                    });
            }
            return ProxyHelper.ScheduleModelDirtyingChartAction(
                Coordinator,
                () =>
                {
                    // The check is repeated on the model thread against the value current at run
                    // time. For example, if the series is already Monthly and Monthly is
                    // requested, nothing is logged, nothing is assigned, and the flag stays false,
                    // so no dirty call is made.
                    if (_series.Frequency != frequency)
                    {
                        // A real change assigns the frequency, calls UpdateChart, and sets the
                        // flag so the callback can mark the chart dirty.
                        _series.Frequency = frequency;
                        _series.UpdateChart();
                        setChartDirty = true;
                    }
                },
                () => { if (setChartDirty) { _series.SetChartDirty(); } });
        }

        public Task<ICS_Adapter> RequestSeriesAdapterAsync(string ticker)
        {
            // Runs GetAdapter on the model thread and hands the adapter back as the task result,
            // without dirtying the chart.
            return NonChartDirtyActionOnModelThread(() => _series.GetAdapter(ticker));
        }

        public Task SetAxisAsync(AxisType axis)
        {
            {
                // The extra brace block only scopes the logging. A usage entry is written when the
                // requested axis differs from the selected one.
                if (axis != _series?.GetSelectedAxis())
                {
                    LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
                        "SetSeriesAxis", () => new
                        {
                            seriesName = _series.SeriesBehavior.Id,
                            currentAxis = axis.GetAttribute<DisplayDescriptionAttribute>().Description,
                            parent = UsageLogging.GetSeriesChartParentPath(_series),
                            parentType = UsageLogging.GetSeriesChartParentType(_series),
                            isComparisonSeries = _series is ICS_CompSeries
                        });
                }
            }

            // Unlike the frequency and currency setters, the axis change is scheduled and the
            // chart is marked dirty even when the axis did not change.
            return ChartDirtyActionOnModelThread(() =>
            {
                _series.SetAxisHack(axis);
            });
        }

        public Task SetCurrencyAsync(CurrencyInfo currency)
        {
            // The chart type behavior must allow currency changes before anything is logged or
            // scheduled.
            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeCurrency);
            if (currency != _series?.CurrencyResolver?.GetCurrencyInfo())
            {
                LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
                    "SetSeriesCurrency", () => new
                    {
                        seriesName = _series.SeriesBehavior.Id,
                        currentCurrency = currency.Currency,
                        parent = UsageLogging.GetSeriesChartParentPath(_series),
                        parentType = UsageLogging.GetSeriesChartParentType(_series),
                        isComparisonSeries = _series is ICS_CompSeries
                    });
            }

            // Same change-only pattern as SetFrequencyAsync. The flag is set only when the
            // resolver's current currency differs, so SetCurrency, UpdateChart and SetChartDirty
            // are skipped for an unchanged currency.
            bool setChartDirty = false;
            return ProxyHelper.ScheduleModelDirtyingChartAction(
                Coordinator,
                () =>
                {
                    if (currency != _series.CurrencyResolver.GetCurrencyInfo())
                    {
                        _series.SetCurrency(currency);
                        _series.UpdateChart();
                        setChartDirty = true;
                    }
                },
                () => { if (setChartDirty) { _series.SetChartDirty(); } });
        }
        /// <summary>
        /// Returns the parent plot's comparison series whose PrimarySeries equals this proxy, or an
        /// empty sequence when there is no parent.
        /// </summary>
        public IEnumerable<CompSeriesProxy> GetComparisonSeries()
        {
            if (Parent == null)
                return Enumerable.Empty<CompSeriesProxy>();

            return ((PlotProxy)Parent).Series.OfType<CompSeriesProxy>().Where(c => c.PrimarySeries == this);
        }

        public bool SupportsCompositeReturns
        {
            get
            {
                return _series.SupportsCompositeReturns;
            }
        }

        public bool SupportsCompositeWeightings
        {
            get
            {
                return _series.SupportsCompositeWeightings;
            }
        }

        #endregion

        /// <summary>
        /// Bindings are created against the model series here, so every property getter above reads
        /// a value set up in this constructor.
        /// </summary>
        public SeriesProxy(ICS_Series series, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(series, coordinator, proxyFactory)
        {
            // The three event stores are created before the model subscriptions at the end of the
            // constructor, so a model event can never reach an uninitialized store.
            _reconcileDataAttributesRequested = new WeakAwareEvent<EventArgs>();
            _drawStyleChangeCompleted = new WeakAwareEvent<DrawStyleChangedEventArgs>();
            _dataPointsChanged = new WeakAwareEvent<SeriesDataPointsChangedEventArgs>();
            
            _series = series;

            _parent = TransformProperty<ICS_Object, ModelProxy>(
                ParentPropertyName,
                _series,
                ParentToProxy,
                "Parent");

            // The same constant names the property on both the proxy side and the model side.
            _seriesAutoColorIndex = BindProperty<int>(
                SeriesAutoColorIndexPropertyName,
                _series,
                SeriesAutoColorIndexPropertyName);

            // Snapshot of the series name; AddFrequencyChangedEventHandler later uses it.
            _name = series.Name;

            _colorSetting = BindProperty<ISeriesColorSetting>(
                "ColorSetting",
               _series);

            _seriesNumber = BindProperty<int>(
                SeriesNumberPropertyName,
                _series,
                ICS_Series.SeriesNumberPropertyName);

            _plotNumber = BindProperty<int>(
                "PlotNumber",
                _series);

            _description = BindProperty<string>(
                DescriptionPropertyName,
                _series,
                ICS_Series.DescriptionPropertyName);

            _label = BindProperty<string>(
                LabelPropertyName,
                _series,
                "Label");

            _axisNum = BindProperty<int>(
                "AxisNum",
                _series);

            _axis = BindProperty<AxisType>(
                ICS_Series.AxisPropertyName,
                _series);

            _isSeriesVisible = BindProperty<bool>(
                "IsSeriesVisible",
                _series);

            _frequency = BindProperty<FrequencySetting>(
                FrequencyPropertyName,
                _series,
                "Frequency");

            _supportedColorSettingTypes = BindProperty<IEnumerable<ColorSettingType>>(
                "SupportedColorSettingTypes", _series);

            _startDate = TransformProperty<ContextRelativeDateResolver, ContextRelativeDate>(
                "StartDate",
                _series, date => date.Date);

            _endDate = TransformProperty<ContextRelativeDateResolver, ContextRelativeDate>(
                "EndDate",
                _series, date => date.Date);

            _sourceFrequencies = BindProperty<IList<FrequencyUnit>>(ICS_Series.SourceFrequenciesPropertyName, series);

            _distributionMethod = BindProperty<DistributionMethods>(ICS_Series.DistributionMethodPropertyName, series);
            _conversionMethod = BindProperty<ConversionMethods>(ICS_Series.ConversionmethodPropertyName, series);
            _naHandlingMethod = BindProperty<NAHandling>(ICS_Series.NAHandlingMethodPropertyName, series);

            // The technical parameter manager proxy comes from the factory rather than being built
            // here.
            SeriesTechnicalParameterManager = proxyFactory.GetSeriesTechnicalParameterManagerProxy(series.TechnicalParametersManager);

            _currency = TransformProperty("Currency", _series, (SeriesCurrencyResolver serCur) => serCur.DisplayCurrency);

            _compositeWeightings = BindProperty<CompositeWeightingOptions>("CompositeWeightings", _series);
            _compositeReturns = BindProperty<CompositeReturnsOptions>("CompositeReturns", _series);


            _userCanModifyDataModeSettings = BindProperty<bool>("UserCanModifyDataModeSettings", _series);

            _chartTypeOptions = BindProperty<SeriesBehavior>("ChartTypeBehavior", _series);

            _ticker = BindProperty<string>(ICS_Series.SeriesTickerPropertyName, _series);

            _seriesGroup = TransformProperty<ICS_SeriesGroup, SeriesGroupProxy>(
                SeriesGroupPropertyName,
                _series,
                SeriesGroupToProxy,
                "SeriesGroup");

            _isComparable = BindProperty<bool>(
                IsComparablePropertyName,
                _series,
                ICS_Series.IsComparablePropertyName);

            _isIndexable = BindProperty<bool>(
                IsIndexablePropertyName,
                _series,
                ICS_Series.IsIndexablePropertyName);

            _isRelable = BindProperty<bool>(
                IsRelablePropertyName,
                _series,
                ICS_Series.IsRelablePropertyName);

            _isHideInRelAndInd = BindProperty<bool>(
                IsHideInRelAndIndPropertyName,
                _series,
                ICS_Series.IsHideInRelAndIndPropertyName);

            _endOfLineLabels = BindProperty<SeriesEndOfLineLabelsMode>(
                ICS_Series.EndOfLineLabelsModePropertyName,
                _series);

            _isReferencingSharedData = _series.IsReferencingSharedData;

            // Starts as an empty set. It stays empty until the model-thread fetch completes and
            // its UI continuation assigns the result, and it stays empty if that fetch does not
            // run to completion.
            _annotationMenuInfo = CreateProperty(AnnotationMenuInfoPropertyName, new HashSet<int>());
            SyncAnnotationMenuInfoAsync();

            _seriesMenuInfo = BindProperty<SeriesMenuInfo>(
                SeriesMenuInfoPropertyName,
                _series,
                "SeriesMenuInfo");

            // Each model event is forwarded through a lambda that captures this proxy, and the
            // proxy is passed on as sender. Nothing in this class removes these subscriptions.
            series.DrawStyleChangeCompleted += (sender, args) => RaiseDrawStyleChangeCompleted(args);
            series.ReconcileDataAttributesRequested += (sender, args) => RaiseReconcileDataAttributesRequested(args);
            series.DataPointsChanged += (sender, args) => RaiseDataPointsChanged(args);
        }

        /// <summary>
        /// Each call creates a further binding on the series' Frequency property and attaches the
        /// handler to its ValueChanged. The binding is not kept in a field, so this class offers no
        /// way to detach the handler.
        /// </summary>
        public void AddFrequencyChangedEventHandler(EventHandler<ValueChangedEventArgs<FrequencySetting>> handler)
        {
            BindProperty<FrequencySetting>(Name, _series, FrequencyPropertyName).ValueChanged += handler;
        }

        public Task<DrawStyleChangedEventArgs> GenerateDrawStyleChangedEventArgsAsync()
        {
            // Builds the event arguments on the model thread and returns them without marking the
            // chart dirty.
            return NonChartDirtyActionOnModelThread(() => _series.GenerateDrawStyleChangedEventArgs());
        }

        public Task ReconcileDataAttributesAsync(IDictionary<string, IDictionary<string, string>> dataAttributes)
        {
            // Reconciliation runs on the model thread and does not dirty the chart.
            return NonChartDirtyActionOnModelThread(() =>
            {
                _series.ReconcileDataAttributes(dataAttributes);
            });
        }

        /// <summary>
        /// The three Raise methods defer the invocation to the UI thread, so subscribers always run
        /// there with this proxy as sender, never the model series.
        /// </summary>
        private void RaiseReconcileDataAttributesRequested(EventArgs args)
        {
            Coordinator.ScheduleOnUI(() => _reconcileDataAttributesRequested.Invoke(this, args), TaskCreationOptions.None);
        }

        private void RaiseDrawStyleChangeCompleted(DrawStyleChangedEventArgs args)
        {
            Coordinator.ScheduleOnUI(() => _drawStyleChangeCompleted.Invoke(this, args), TaskCreationOptions.None);
        }

        private void RaiseDataPointsChanged(SeriesDataPointsChangedEventArgs args)
        {
            Coordinator.ScheduleOnUI(() => _dataPointsChanged.Invoke(this, args), TaskCreationOptions.None);
        }

        public Task AddValuationLineSeriesAsync()
        {
            // Only a plot parent can host the new series; for any other parent the method returns
            // the no-op task and adds nothing.
            var plotProxy = Parent as PlotProxy;
            if (plotProxy == null)
                return Tasks.NoOp;

            // Asks the plot to add a series of this kind. The continuation runs only if that task
            // ran to completion; it casts the added proxy to ValuationLineSeriesProxy and attaches
            // it to this series by plot number and series number.
            var addSeriesTask = plotProxy.AddSeriesAsync("Uber Reference Line");
            return Coordinator.ContinueOnUI(addSeriesTask,
                                            addedObj =>
                                            ((ValuationLineSeriesProxy) addedObj).SetParentAsync(PlotNumber,
                                                                                                 SeriesNumber),
                                            TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Converts the model parent to the matching proxy: plot to plot proxy, series to series
        /// proxy, and null for any other type or a null parent.
        /// </summary>
        private ModelProxy ParentToProxy(ICS_Object o)
        {
            if (o is ICS_Plot)
                return ProxyFactory.GetPlotProxy((ICS_Plot)o);

            if (o is ICS_Series)
                return ProxyFactory.GetSeriesProxy((ICS_Series)o);

            return null;
        }

        private SeriesGroupProxy SeriesGroupToProxy(ICS_SeriesGroup g)
        {
            // Passes null through without calling the factory.
            return g != null ? ProxyFactory.GetSeriesGroupProxy(g) : null;
        }

        [Obsolete]
        public Task SetDrawStyleAsync(long drawStyleId)
        {
            // The draw style precondition is checked here on the numeric id path, and again in the
            // typed overload it delegates to.
            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeDrawStyle);
            IcsDrawStyle drawStyle;
            // An id that cannot be converted to an IcsDrawStyle leaves the series unchanged, and
            // the method returns the no-op task.
            if (IcsDrawStyleInterops.TryConvertFromFdsChartDrawStyleToIcsDrawStyle(drawStyleId, out drawStyle))
                return this.SetDrawStyleAsync(drawStyle);
            else
            {
                return Tasks.NoOp;
            }
        }


        public Task SetDrawStyleAsync(IcsDrawStyle drawStyle)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.CanChangeDrawStyle);
            // Unlike the frequency and currency setters, this logs every call, even when the draw
            // style is unchanged.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
                "SetSeriesDrawstyle", () => new
                {
                    seriesName = _series.SeriesBehavior.Id,
                    currentDrawStyle = drawStyle.FdsChartDrawStyle.ToString(),
                    parent = UsageLogging.GetSeriesChartParentPath(_series),
                    parentType = UsageLogging.GetSeriesChartParentType(_series),
                    isComparisonSeries = _series is ICS_CompSeries
                });

            // ChangeDrawStyle is followed by UpdateChart on the model thread, and the chart is
            // marked dirty after both.
            return ChartDirtyActionOnModelThread(() =>
            {
                _series.ChangeDrawStyle(drawStyle);
                _series.UpdateChart();
            });
        }

        public Task SetIsComparableAsync(bool isComparable)
        {
            // Each of the four advanced-option setters requires SupportsAdvancedOptions, logs the
            // request, and schedules one model call that dirties the chart.
            ChartTypeContract.Requires(ChartTypeBehavior.SupportsAdvancedOptions);
            // The plot fields are read through a cast of the model parent; when the series has no
            // parent, the null-conditional and ?? "" log empty strings.
            LogUsageUtilities.TryLogAsJsonValue(Logging.LoggingConstants.UsageLogging,
                "SetSeriesIsComparable", () => new
                {
                    seriesName = _series.SeriesBehavior.Id,
                    isComparable,
                    seriesFql = _series.GetYDataFqlForDecorating(),
                    plotBaseType = ((ICS_Plot)_series.Parent)?.EffectiveDataMode.GetDescription() ?? "",
                    plotDataMode = ((ICS_Plot)_series.Parent)?.DataModeInfo.DataModeSelection.ToString() ?? "",
                    parent = UsageLogging.GetSeriesChartParentPath(_series),
                    parentType = UsageLogging.GetSeriesChartParentType(_series)
                });

            // The model is updated through SetCompare.
            return ChartDirtyActionOnModelThread(() => _series.SetCompare(isComparable));
        }

        public Task SetIsIndexableAsync(bool isIndexable)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.SupportsAdvancedOptions);
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
                "SetSeriesIsIndexable", () => new
                {
                    seriesName = _series.SeriesBehavior.Id,
                    isIndexable,
                    seriesFql = _series.GetYDataFqlForDecorating(),
                    plotBaseType = ((ICS_Plot)_series.Parent)?.EffectiveDataMode.GetDescription() ?? "",
                    plotDataMode = ((ICS_Plot)_series.Parent)?.DataModeInfo.DataModeSelection.ToString() ?? "",
                    parent = UsageLogging.GetSeriesChartParentPath(_series),
                    parentType = UsageLogging.GetSeriesChartParentType(_series)
                });

            // The model is updated through SetIndex.
            return ChartDirtyActionOnModelThread(() => _series.SetIndex(isIndexable));
        }

        public Task SetIsRelableAsync(bool isRelable)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.SupportsAdvancedOptions);
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
                "SetSeriesIsRelable", () => new
                {
                    seriesName = _series.SeriesBehavior.Id,
                    isRelable,
                    seriesFql = _series.GetYDataFqlForDecorating(),
                    plotBaseType = ((ICS_Plot)_series.Parent)?.EffectiveDataMode.GetDescription() ?? "",
                    plotDataMode = ((ICS_Plot)_series.Parent)?.DataModeInfo.DataModeSelection.ToString() ?? "",
                    parent = UsageLogging.GetSeriesChartParentPath(_series),
                    parentType = UsageLogging.GetSeriesChartParentType(_series)
                });

            // The model is updated through SetRelative.
            return ChartDirtyActionOnModelThread(() => _series.SetRelative(isRelable));
        }

        public Task SetIsHideInRelAndIndAsync(bool isHideInRelAndInd)
        {
            ChartTypeContract.Requires(ChartTypeBehavior.SupportsAdvancedOptions);
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging,
                "SetSeriesIsHiddenInIndexAndRelative", () => new
                {
                    seriesName = _series.SeriesBehavior.Id,
                    isHideInRelAndInd,
                    seriesFql = _series.GetYDataFqlForDecorating(),
                    plotBaseType = ((ICS_Plot)_series.Parent)?.EffectiveDataMode.GetDescription() ?? "",
                    plotDataMode = ((ICS_Plot)_series.Parent)?.DataModeInfo.DataModeSelection.ToString() ?? "",
                    parent = UsageLogging.GetSeriesChartParentPath(_series),
                    parentType = UsageLogging.GetSeriesChartParentType(_series)
                });

            // The model is updated through SetHide.
            return ChartDirtyActionOnModelThread(() => _series.SetHide(isHideInRelAndInd));
        }

        public Task SetTechnicalParametersAsync(IDictionary<string,string> techParams)
        {
            // Declares that the dictionary must be non-null before the change is scheduled.
            Contract.Requires(techParams != null);
            // The whole dictionary is handed to the model manager in a single call, and the chart
            // is then marked dirty.
            return ChartDirtyActionOnModelThread(() => _series.TechnicalParametersManager.SetTechnicalParameter(techParams));
        }

        /// <summary>
        /// Fire-and-forget: nothing is returned to the caller. The info is read on the model thread
        /// and assigned on the UI thread, and the current set is kept if the read does not run to
        /// completion.
        /// </summary>
        private void SyncAnnotationMenuInfoAsync()
        {
            var modelTask = Coordinator.ScheduleOnModel(() => _series.GetAnnotationMenuInfo(), TaskCreationOptions.None);
            Coordinator.ContinueOnUI(modelTask, info => AnnotationMenuInfo = info, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// Rebuilds the set instead of editing it in place. For example, {1, 4} with Add 7 becomes
        /// {1, 4, 7}, and {1, 4} with Remove 9 becomes a new {1, 4}. The new set is assigned even
        /// when its contents are unchanged.
        /// </summary>
        internal void OnAnnotationMenuInfoChanged(AnnotationMenuChangedArgs args)
        {
            var newInfo = new HashSet<int>(AnnotationMenuInfo);

            if (args.Op == AnnotationMenuChangedArgs.Operation.Add)
            {
                newInfo.Add(args.SelectedAnnot);
            }
            else if (args.Op == AnnotationMenuChangedArgs.Operation.Remove)
            {
                newInfo.Remove(args.SelectedAnnot);
            }
            else
            {
                // An unknown operation throws before the assignment, so AnnotationMenuInfo keeps
                // its previous set.
                throw new InvalidOperationException("An invalid operation was performed on the series annotation menu info structure");
            }

            AnnotationMenuInfo = newInfo;
        }

        public Task<string> GetAuditLinkAsync(int index)
        {
            // A usage entry is written before the link is requested; fetching the link does not
            // dirty the chart.
            LogUsageUtilities.TryLogAsJsonValue(Logging.LoggingConstants.UsageLogging, "Audit",
                () => new { isSeriesAudit = true });
            return NonChartDirtyActionOnModelThread(() => _series.GetAuditLink(index));
        }

        public Task SetCompositeWeightingsAsync(CompositeWeightingOptions o)
        {
            return ChartDirtyActionOnModelThread(() => _series.SetCompositeWeightings(o));
        }

        public Task<DataProxy[]> GetDataSetAsync()
        {
            // The model's data set is read on the model thread, nulls are dropped, and the result
            // is copied to an array, so the UI step works on a snapshot rather than the live
            // collection.
            var getDataTask = NonChartDirtyActionOnModelThread(
                () => _series.DataGroup.DataSet.WhereNotNull().ToArray());

            // On the UI thread, each data item gets a proxy and its initialization is started; the
            // result is produced only once all of those tasks have run to completion. Unwrap turns
            // the nested task into one task of the proxy array.
            return Coordinator.ContinueOnUI(getDataTask,
                dataSet =>
                {
                    var dataProxies = new List<DataProxy>();
                    var tasks = new List<Task>();
                    foreach (ICS_Data data in dataSet)
                    {
                        var dataProxy = ProxyFactory.GetDataProxy(data);
                        tasks.Add(dataProxy.EnsureInitializedAsync());
                        // Proxies are collected in data set order, so the returned array keeps the
                        // model's order.
                        dataProxies.Add(dataProxy);
                    }

                    var whenInitializedTask = Tasks.WhenAll(tasks.ToArray());
                    return Coordinator.ContinueOnUI(whenInitializedTask, () => dataProxies.ToArray(), TaskContinuationOptions.OnlyOnRanToCompletion);
                },
                TaskContinuationOptions.OnlyOnRanToCompletion)
                .Unwrap();
        }

        public Task SetCompositeReturnsAsync(CompositeReturnsOptions o)
        {
            return ChartDirtyActionOnModelThread(() => _series.SetCompositeReturns(o));
        }

        /// <summary>
        /// Runs synchronously on the calling thread; it is not scheduled on the model thread.
        /// </summary>
        public FrequencySetting GetFullyResolvedFrequency()
        {
            return _series.GetFullyResolvedFrequency();
        }

        /// <summary>
        /// Hook that callers can await after view model setup; here it does nothing and returns the
        /// no-op task.
        /// </summary>
        public virtual Task PostViewModelInitializationTasks()
        {
            return Tasks.NoOp;
        }

        /// <summary>
        /// Shared path for the model changes in this class that dirty the chart: the action runs on
        /// the model thread and SetChartDirty is passed as the dirtying callback.
        /// </summary>
        protected Task ChartDirtyActionOnModelThread(Action actionToExecute)
        {
            return ProxyHelper.ScheduleModelDirtyingChartAction(
                Coordinator,
                actionToExecute,
                () => _series.SetChartDirty());
        }

        /// <summary>
        /// Same dirty callback as above, but the action is scheduled as a named operation with the
        /// given behavior through ScheduleOperationDirtyingChartAction.
        /// </summary>
        protected Task ChartDirtyActionOnOperation(Action actionToExecute, OperationBehavior behavior, string operName)
        {
            return ProxyHelper.ScheduleOperationDirtyingChartAction(
                Coordinator,
                actionToExecute,
                () => _series.SetChartDirty(),
                behavior,
                operName);
        }
    }
}
