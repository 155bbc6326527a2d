using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Command;

namespace BelreVo.Platform.Application.ICS.Application.Frequency
{
    /// <summary>
    /// Selector for frequency unit
    /// </summary>
    /// <typeparam name="TProxy">Type of the proxy object to invoke frequency calculation</typeparam>
    public abstract class FrequencySelectorViewModel<TProxy> : ViewModelBase where TProxy : BelreVo.Platform.Application.ICS.Model.Proxies.ModelProxy
    {
        #region Properties

        /// <summary>
        /// The frequency properties that is considered as final selected
        /// </summary>
        private readonly ObservableProperty<FrequencyUnit> _selectedFrequencyUnit;
        
        /// <summary>
        /// The frequency properties that are selectable according the selected started date and end date
        /// </summary>
        private readonly ComputedProperty<IEnumerable<FrequencyUnit>> _availableFrequencies;

        /// <summary>
        /// The Date range of frequency
        /// </summary>
        private readonly ObservableProperty<DateSpan> _dateRange;

        /// <summary>
        /// The frequency interval
        /// </summary>
        private readonly ObservableProperty<int> _frequencyInterval;

        /// <summary>
        /// Minimum allowed frequency interval
        /// </summary>
        private readonly ObservableProperty<int> _minInterval;

        /// <summary>
        /// Maximum allower frequency interval
        /// </summary>
        private readonly ObservableProperty<int> _maxInterval;

        /// <summary>
        /// Available frequency interval options to be used as source in drop-down lists or for validation purposes. 
        /// </summary>
        private readonly ComputedProperty<IEnumerable<int>> _intervalOptions;

        /// <summary>
        /// A bound proxy of a <see cref="FrequencySetting"/> stored in the target object.
        /// </summary>
        private readonly BoundProperty<FrequencySetting> _modelBoundFrequency;

        /// <summary>
        /// A bound proxy of a start date(<see cref="ContextRelativeDate"/>) stored in <see cref="ChartProxy"/>.
        /// </summary>
        private readonly BoundProperty<ContextRelativeDate> _modelBoundStartDate;

        /// <summary>
        /// A bound proxy of a end date(<see cref="ContextRelativeDate"/>) stored in <see cref="ChartProxy"/>.
        /// </summary>
        private readonly BoundProperty<ContextRelativeDate> _modelBoundEndDate;

        /// <summary>
        /// Synchronous cache of the start date value from the bound property.
        /// Used only to avoid inter-thread synchronization in an expensive computation function.
        /// Always use ObservableProperty to get the start date if possible.
        /// </summary>
        private ContextRelativeDate _dateRangeStart;

        /// <summary>
        /// Synchronous cache of the end date value from the bound property.
        /// Used only to avoid inter-thread synchronization in an expensive computation function.
        /// Always use ObservableProperty to get the end date if possible.
        /// </summary>
        private ContextRelativeDate _dateRangeEnd;

        /// <summary>
        /// Number of the most recently started date range resolution.
        /// </summary>
        private int _dateRangeVersion;

        /// <summary>
        /// The chart this frequency viewmodel belongs to
        /// </summary>
        protected readonly ChartProxy _chart;
        
        /// <summary>
        /// The proxy this frequency viewmodel lives in
        /// </summary>
        private readonly TProxy _targetObject;
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="FrequencySelectorViewModel&lt;TProxy&gt;"/> class.
        /// </summary>
        /// <param name="chart">The chart.</param>
        /// <param name="targetObject">The targetObject.</param>
        /// <param name="services">The services.</param>
        protected FrequencySelectorViewModel(ChartProxy chart, TProxy targetObject, IServiceProvider services)
            : base(services)
        {
            // Both proxies are required: the date bindings, the frequency binding and the
            // chart-type dependency below all read from them, so null would fail on the first
            // binding rather than later.
            Contract.Requires(null != chart);
            Contract.Requires(null != targetObject);

            _chart = chart;
            _targetObject = targetObject;
            // The date fields are seeded from the bound values here because the ValueChanged
            // handlers attached further down only cover later changes, not the values already
            // present.
            _modelBoundStartDate = BindProperty<ContextRelativeDate>("StartDate", chart);
            _modelBoundEndDate = BindProperty<ContextRelativeDate>("EndDate", chart);
            _modelBoundFrequency = BindProperty<FrequencySetting>("Frequency", targetObject);
            _dateRangeStart = _modelBoundStartDate.Value;
            _dateRangeEnd = _modelBoundEndDate.Value;

            // DateRange starts at DateSpan.Max until the first asynchronous resolution finishes,
            // so availability and validity checks run against the widest range in the meantime.
            _dateRange = CreateProperty("DateRange", DateSpan.Max);
                        
            // Interval and unit are seeded from the model setting when one exists, falling back to
            // interval 1 and the Automatic unit when the target has no frequency yet.
            _frequencyInterval = CreateProperty("FrequencyInterval", ModelBoundFrequency != null ? ModelBoundFrequency.Interval : 1);
            _selectedFrequencyUnit = CreateProperty("SelectedFrequencyUnit", ModelBoundFrequency != null ? ModelBoundFrequency.FreqUnit : FrequencyUnit.Automatic);

            _availableFrequencies = ComputeProperty<IEnumerable<FrequencyUnit>>("AvailableFrequencies", ComputeAvailableFrequencyUnits);
            // Available units depend on the chart type as well as the date range, so a chart type
            // change alone also recomputes the list and may correct the selection.
            _availableFrequencies.AddDependency(chart, "ChartTypeBehavior");
            // MaxInterval must be created after the selected unit, since its first value is read
            // from that unit; later changes reach it through OnSelectedFrequencyUnitChange.
            _maxInterval = CreateProperty("MaxInterval", SelectedFrequencyUnit.MaxInterval);
            _minInterval = CreateProperty("MinInterval", 1);

            _applyFreqUnitCommand = new RelayCommand<FrequencyUnit>(ApplyCommandHandler);
                        
            // create the generator for available intervals
            _intervalOptions = ComputeProperty("IntervalOptions", GenerateIntervalOptions);
            // Interval options are regenerated whenever either bound moves, which in turn may snap
            // FrequencyInterval to MaxInterval in OnAvailableIntervalOptionsChange.
            _intervalOptions.AddDependency(this, "MaxInterval");
            _intervalOptions.AddDependency(this, "MinInterval");

            // refresh _dateRangeStart when DateRangeStart is changed
            _modelBoundStartDate.ValueChanged += (_, args) => DateRangeStart = args.NewValue;

            // refresh _dateRangeEnd when get notified that End date has been changed.
            _modelBoundEndDate.ValueChanged += (_, args) => DateRangeEnd = args.NewValue;

            // available frequency changed
            _availableFrequencies.ValueChanged += (_, __) => OnAvailableFrequenciesChange();

            // Frequency unit changed
            _selectedFrequencyUnit.ValueChanged += (_, __) => OnSelectedFrequencyUnitChange();

            // IntervalOptions changed
            _intervalOptions.ValueChanged += (_, __) => OnAvailableIntervalOptionsChange();

            // DateRange changed
            _dateRange.ValueChanged += (_, __) => OnDateRangeChange();

            // Take over the new frequency when the target frequency property changes
            _modelBoundFrequency.ValueChanged += (_, args) =>
            {
                // The unit is set before the interval so that the unit change first updates
                // MaxInterval and the interval options; the incoming interval is then applied
                // against the new bounds instead of being overwritten by the options handler.
                SetFrequencyUnit(args.NewValue.FreqUnit);
                SetFrequencyInterval(args.NewValue.Interval);
            };

            // Runs only after initialization completes successfully and on the UI thread; a failed
            // or cancelled initialization leaves the constructor-time values and DateSpan.Max in
            // place.
            Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(
                    EnsureInitializedAsync(),
                    () => {
                              if (ModelBoundFrequency != null)
                              {
                                  SetFrequencyUnit(ModelBoundFrequency.FreqUnit);
                                  SetFrequencyInterval(ModelBoundFrequency.Interval);
                              }
                              // The date range is resolved last, so the validity check in
                              // OnDateRangeChange sees the model's unit and interval rather than
                              // the defaults.
                              RecomputeDateRange();
                          },
                    TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        #region events

        /// <summary>
        /// Occurs when [selected frequency changed].
        /// </summary>
        public event EventHandler SelectedFrequencyChanged;

        #endregion

        #region Implements

        /// <summary>
        /// Gets the frequency service.
        /// </summary>
        protected IFrequencyService FrequencyService => Services.GetServiceOrThrow<IFrequencyService>();

        /// <summary>
        /// Gets the target object.
        /// </summary>
        /// <value>
        /// The target object.
        /// </value>
        protected TProxy TargetObject => _targetObject;

        /// <summary>
        /// Gets or sets the nominal start of date for resolving available frequency units, if range is invalid.
        /// </summary>
        public ContextRelativeDate DateRangeStart
        {
            get => _dateRangeStart;
            set
            {
                _dateRangeStart = value;
                // Every start date change triggers a new asynchronous range resolution; only the
                // most recently started resolution sets DateRange.
                RecomputeDateRange();
            }
        }

        // The local frequency setting to be bound with model frequency setting. 
        private FrequencySetting ModelBoundFrequency => _modelBoundFrequency.Value;

        /// <summary>
        /// Gets or sets the nominal end of date for resolving available frequency units, if range is invalid.
        /// </summary>
        public ContextRelativeDate DateRangeEnd
        {
            get => _dateRangeEnd;
            set
            {
                _dateRangeEnd = value;
                RecomputeDateRange();
            }
        }

        /// <summary>
        /// Gets or sets the frequency range.
        /// </summary>
        protected DateSpan DateRange
        {
            get => _dateRange.Value;
            private set => _dateRange.Value = value;
        }

        /// <summary>
        /// Gets the interval options.
        /// </summary>
        /// <value>
        /// The interval options.
        /// </value>
        public IEnumerable<int> IntervalOptions => _intervalOptions.Value;

        /// <summary>
        /// Sets the frequency interval.
        /// </summary>
        /// <param name="interval">The interval.</param>
        protected void SetFrequencyInterval(int interval)
        {
            _frequencyInterval.Value = interval;
        }
        
        /// <summary>
        /// Gets or sets the frequency interval.
        /// </summary>
        /// <value>
        /// The interval.
        /// </value>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public virtual int FrequencyInterval
        {
            get => _frequencyInterval.Value;

            set
            {
                    // Assigns the interval without checking it against IntervalOptions; correction
                    // happens only when the options themselves change.
                    _frequencyInterval.Value = value;
            }
        }

        /// <summary>
        /// Gets the max interval.
        /// </summary>
        /// <value>
        /// The max interval.
        /// </value>
        public int MaxInterval
        {
            get => _maxInterval.Value;
            private set => _maxInterval.Value = value;

        }

        /// <summary>
        /// Gets or sets the minimum interval.
        /// </summary>
        /// <value>
        /// The minimum interval.
        /// </value>
        public int MinInterval
        {
            get => _minInterval.Value;
            protected set => _minInterval.Value = value;
        }

        /// <summary>
        /// Sets the frequency unit.
        /// </summary>
        /// <param name="unit">The unit.</param>
        protected void SetFrequencyUnit(FrequencyUnit unit)
        {
            // A null unit is ignored so the selection always keeps its previous unit; MaxInterval
            // and other readers dereference it without checks.
            if (unit == null)
            {
                return;
            }

            _selectedFrequencyUnit.Value = unit;
        }

        /// <summary>
        /// Gets or sets the selected frequency unit.
        /// </summary>
        /// <value>
        /// The selected frequency unit.
        /// </value>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public virtual FrequencyUnit SelectedFrequencyUnit
        {
            get => _selectedFrequencyUnit.Value;

            set
            {
                if (value == null)
                {
                    // Do not allow to reset SelectedFrequencyUnit to null.
                    return;
                }
                _selectedFrequencyUnit.Value = value;
                // Unlike SetFrequencyUnit, this setter raises SelectedFrequencyChanged, so only
                // user-facing assignments notify listeners, not internal corrections.
                RaiseSelectedFrequencyChange();
            }
        }

        /// <summary>
        /// Occurs when SelectedFrequencyUnit changed.
        /// </summary>
        private void RaiseSelectedFrequencyChange()
        {
            SelectedFrequencyChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Gets the available frequencies.
        /// </summary>
        /// <value>
        /// The available frequencies.
        /// </value>
        public IEnumerable<FrequencyUnit> AvailableFrequencies => _availableFrequencies.Value;
        #endregion

        #region impl
        
        /// <summary>
        /// Called when the selected frequency unit changed.
        /// </summary>
        protected virtual void OnSelectedFrequencyUnitChange()
        {
            // Recalulate the max interval
            MaxInterval =  SelectedFrequencyUnit.MaxInterval;
        }

        /// <summary>
        /// Recompute the IntervalOptions
        /// </summary>
        /// <returns>Available interval options according to MinInterval and MaxInterval</returns>
        private IEnumerable<int> GenerateIntervalOptions()
        {
            IList<int> rv = new List<int>();

            // Produces every integer from MinInterval to MaxInterval inclusive, e.g. 1 to 4 gives
            // 1, 2, 3, 4; if Min exceeds Max the list is empty. The checked addition throws rather
            // than wrapping when MaxInterval is int.MaxValue.
            for (int i = MinInterval; i <= MaxInterval; i = checked(i + 1))
            {
                rv.Add(i);
            }

            return rv;
        }

        /// <summary>
        /// Ensure the frequency is valid after date range being recalculated.
        /// </summary>
        private void OnDateRangeChange()
        {
            // Recompute available frequencies and try to select lesser granular
            // frequency if currently selected is not available.
            _availableFrequencies.Recompute();            
            // Available units are recomputed first so the validity check below runs after any
            // correction made by OnAvailableFrequenciesChange; the setting is then built from the
            // unit and interval current at that point.
            var userDefinedValue = FrequencySetting.GetOrCreate(SelectedFrequencyUnit, FrequencyInterval);
            if (!FrequencyService.IsFrequencyValid(userDefinedValue, DateRange, _chart.ChartTypeBehavior))
            {
                // When the current pair does not fit the new range and chart type, the service's
                // correction is taken, with FailbackFrequency as its fallback.
                var correctedFreq = FrequencyService.GetCorrectedFrequency(userDefinedValue, DateRange, FailbackFrequency, _chart.ChartTypeBehavior); 
                // Change the frequency according to FrequencyService's return value.
                SetFrequencyInterval(correctedFreq.Interval);
                // Here the interval is set before the unit; the unit change may then lower
                // MaxInterval, and the options handler can replace the corrected interval with the
                // new MaxInterval if it no longer fits.
                SetFrequencyUnit(correctedFreq.FreqUnit);
            }

        }

        /// <summary>
        /// Refresh selected frequency interval when available frequency intervals changed
        /// </summary>
        protected void OnAvailableIntervalOptionsChange()
        {
            // if selectedInterval is not in the availbale option, set it as MaxInterval
            if (!IntervalOptions.Contains(FrequencyInterval))
            {
                // An interval outside the new options becomes MaxInterval, e.g. interval 10 with
                // options 1 to 6 becomes 6.
                SetFrequencyInterval(MaxInterval);
            }
        }

        /// <summary>
        /// Recalculates the selected frequency unit when available frequencies changed
        /// </summary>
        protected void OnAvailableFrequenciesChange()
        {
            // if selected frequency unit no longer exist in available list 
            if (!AvailableFrequencies.Contains(SelectedFrequencyUnit))
            {
                // The correction starts from the current unit and interval, so the service can
                // keep the interval where it still fits the replacement unit.
                var correctedFreq = FrequencyService.GetCorrectedFrequency(FrequencySetting.GetOrCreate(SelectedFrequencyUnit, FrequencyInterval), DateRange, FailbackFrequency, _chart.ChartTypeBehavior);
                // Change the frequency according to FrequencyService's return value.
                SetFrequencyInterval(correctedFreq.Interval);
                // As in OnDateRangeChange, the interval is applied before the unit, so the unit's
                // MaxInterval can still clamp it afterwards.
                SetFrequencyUnit(correctedFreq.FreqUnit);
            }

        }

        
        #endregion

        #region compute dates

        /// <summary>
        /// The most frequent frequency possible, will be use if could not get one from FrequencyService.
        /// </summary>
        protected abstract FrequencySetting FailbackFrequency { get;  }

        /// <summary>
        /// Recomputes the range of date between <see cref="DateRangeStart"/> and <see cref="DateRangeEnd"/>.
        /// </summary>
        private void RecomputeDateRange()
        {
            // Nothing to resolve while a date is missing
            if (DateRangeStart == null || DateRangeEnd == null)
            {
                // Until both dates are known, DateRange keeps its last resolved value, or
                // DateSpan.Max if none has been resolved yet.
                return;
            }

            //trigger async _dateRange operation
            var version = ++_dateRangeVersion;
            var spanTask = this.Services.GetServiceOrThrow<IDateResolutionService>()
                .ResolveTimeBetweenDatesAsync(DateRangeStart, DateRangeEnd);
            // DateRange is assigned on the UI thread only after successful resolution; failed or
            // cancelled lookups leave the previous range unchanged.
            this.Services.GetServiceOrThrow<ICoordinator>()
                .ContinueOnUI(spanTask,
                span => { if (version == _dateRangeVersion) { DateRange = span; } }, TaskContinuationOptions.OnlyOnRanToCompletion);
                
        }

        #endregion
        #region cmd

        /// <summary>
        /// Gets the apply command.
        /// </summary>
        /// <value>
        /// The apply command.
        /// </value>
        public ICommand ApplyCommand => _applyFreqUnitCommand;
        private readonly RelayCommand<FrequencyUnit> _applyFreqUnitCommand;

        /// <summary>
        /// Handles the apply command
        /// </summary>
        /// <param name="frequencyUnit"></param>
        private void ApplyCommandHandler(FrequencyUnit frequencyUnit)
        {
            // The command parameter must carry a unit; the property setter would otherwise ignore
            // a null unit silently and Apply would still run.
            Contract.Requires(null != frequencyUnit);

            SelectedFrequencyUnit = frequencyUnit;
            // Apply runs after the selection changed event, and its returned task is not awaited.
            Apply();
        }

        #endregion

        /// <summary>
        /// Refresh the property view states after <see cref="SelectedFrequencyUnit"/>and <see cref="FrequencyInterval"/> be deployed on the target object.
        /// </summary>
        /// <returns></returns>
        public abstract Task Apply();

        /// <summary>
        /// All available frequency units.
        /// </summary>
        /// <returns>all available frequency unit.</returns>
        protected abstract IEnumerable<FrequencyUnit> ComputeAvailableFrequencyUnits();
    }
}
