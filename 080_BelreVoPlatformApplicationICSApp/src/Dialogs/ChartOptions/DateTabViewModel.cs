/*
 * Backs the Dates tab of the chart options dialog: it holds the chart's date range, frequency and
 * calendar choice, and pushes them to the chart and its series when the edit ends. Start date, end
 * date and frequency edits are copied onto every series entry as they happen. The calendar is
 * stored as a code but shown by display name, using a map that starts with three fixed calendars
 * and is filled in later from the calendar converter. An intraday frequency disables the calendar
 * and forces the local one; switching back restores the last calendar picked while it was enabled.
 */
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
	/// <summary>
	/// A view model for date changes.
	/// </summary>
	/// <seealso cref="BelreVo.Platform.Application.ICS.Application.Infrastructure.ViewModelBase" />
	/// <seealso cref="System.ComponentModel.IEditableObject" />
	internal sealed class DateTabViewModel : ViewModelBase, 
        ITabViewModel, 
        IEditableObject
    {
        public static readonly string SelectedCalendarPropertyName = nameof(SelectedCalendarSetting);
        public static readonly string AvailableChartCalendarsPropertyName = nameof(AvailableChartCalendars);
        public static readonly string CalendarEnabledPropertyName = nameof(CalendarEnabled);

        /// <summary>
        /// Keys are calendar codes and values are display names, so the local calendar forced for
        /// intraday has a name before the converter's data arrives.
        /// </summary>
        private static readonly IDictionary<string, string> HardcodedAdditionalCalendars = 
            new Dictionary<string, string>
            {
                {"LOCAL", "Local"},
                {"FIVEDAY", "Five Day"},
                {"SEVENDAY", "Seven Day"}
            };

		private readonly TransformedProperty<bool, string> _autoFrequencyToolTip;
	    private readonly ComputedProperty<bool> _isIntradayFrequencyActive;
		
		/// <summary>
		/// Code-to-display-name map, built as a copy of the fixed entries so that merging the
		/// converter's entries leaves the static dictionary untouched.
		/// </summary>
		private readonly IDictionary<string, string> _codedCalendarToDisplayNameMap;

		public string AutoFrequencyToolTip => _autoFrequencyToolTip.Value;

		/// <summary>
		/// Intraday thresholds come first, followed by the end-of-day lines, so the intraday
		/// tooltip shows both sets of rules.
		/// </summary>
		private static string IntradayAutoFrequencyToolTip => 
			"<= 2 days:    1 Minute" + Environment.NewLine + 
			"<= 5 days:    5 Minute" + Environment.NewLine +
			"<= 10 days:   10 Minute" + Environment.NewLine +
			"<= 20 days:   1 Hour" + Environment.NewLine + 
			EndOfDayAutoFrequencyToolTip;

	    private static string EndOfDayAutoFrequencyToolTip =>
		    "<= 3 years:   Daily" + Environment.NewLine + 
		    "<= 9 years:   Weekly" + Environment.NewLine + 
		    "> 9 years:    Monthly";

	    public bool IsIntradayFrequencyActive => _isIntradayFrequencyActive.Value;

        public string Name => ChartOptionsDialogResources.Dates;

        private readonly BoundProperty<string> _modelBoundSelectedCalendarSetting;
        private readonly ObservableProperty<string> _selectedCalendarSetting;
        private readonly ObservableProperty<bool> _calendarEnabled;
        private readonly DateTabSeriesListViewModel _seriesListViewModel;

        public IEnumerable<string> AvailableChartCalendars => _codedCalendarToDisplayNameMap.Values.ToArray();
        
        public string SelectedCalendarSetting
        {
            get
            {
                
                // Falls back to the raw code when no name is known, e.g. a code other than the
                // three fixed ones read before the converter task has finished.
                return _codedCalendarToDisplayNameMap.TryGetValue(_selectedCalendarSetting.Value, out var calendar) ? 
                    calendar : 
                    _selectedCalendarSetting.Value;
            }
            set
            {
                // A null or empty selection from the UI is ignored and the stored code stays as it
                // was.
                if (!string.IsNullOrEmpty(value))
                {
                    // The display name is mapped back to a code, so the stored value has the same
                    // form as the chart's Calendar value and the value sent by SetCalendarAsync.
                    _selectedCalendarSetting.Value = _codedCalendarToDisplayNameMap.ReverseLookup(value);
                }
            }
        }

        public bool CanChangeCalendar => _chartProxy.ChartTypeBehavior.CanChangeCalendar;

        public bool CalendarEnabled
        {
            get => _calendarEnabled.Value;
            private set => _calendarEnabled.Value = value;
        }

        public DateTabSeriesListViewModel SeriesListViewModel => _seriesListViewModel;

        public ChartDateRangeViewModel DateRangeParameter => _dateRangeParameter;

        /// <summary>
        /// Keeps the tab's selection in step when the chart's Calendar changes outside this tab.
        /// </summary>
        private void OnModelBoundCalendarChange(object sender, ValueChangedEventArgs<string> arg)
        {
            _selectedCalendarSetting.Value = arg.NewValue;
        }

        internal DateTabViewModel(ChartProxy chartProxy, IServiceProvider serviceProvider):
            base(serviceProvider)
        {
            _codedCalendarToDisplayNameMap = 
                new Dictionary<string, string>(HardcodedAdditionalCalendars);

            _chartProxy = chartProxy;
            _dateRangeParameter = new ChartDateRangeViewModel(serviceProvider, _chartProxy);
            _seriesListViewModel = new DateTabSeriesListViewModel(chartProxy, serviceProvider);
            _isIntradayFrequencyActive =
             ComputeProperty<bool>(nameof(IsIntradayFrequencyActive),
                () => this.DateRangeParameter.FrequencyParameter.Frequency.Type == General.FrequencyType.Intraday);
            // Any property change on the frequency parameter recomputes the intraday flag, and
            // AutoFrequencyToolTip follows because it is declared to depend on that flag.
            this._dateRangeParameter.FrequencyParameter.PropertyChanged += (_, __) => this._isIntradayFrequencyActive.Recompute();
			_autoFrequencyToolTip = TransformProperty<bool, string>(nameof(AutoFrequencyToolTip), this, 
				intraday => intraday ? IntradayAutoFrequencyToolTip : EndOfDayAutoFrequencyToolTip, nameof(IsIntradayFrequencyActive));



            // The selection starts as the chart's current calendar code, and the cache starts as
            // the chart's HistoricalCalendar, which is what a return from intraday restores until
            // the user picks another calendar.
            _modelBoundSelectedCalendarSetting =
                BindProperty<string>(nameof(_chartProxy.Calendar), chartProxy);
            _selectedCalendarSetting = CreateProperty(SelectedCalendarPropertyName,
                _modelBoundSelectedCalendarSetting.Value);
            _modelBoundSelectedCalendarSetting.ValueChanged += OnModelBoundCalendarChange;
            _historicalCachedCalendar = _chartProxy.HistoricalCalendar;

            _calendarEnabled = CreateProperty(CalendarEnabledPropertyName, true);

            // start fetching available calendars
            var coordinator = serviceProvider.GetServiceOrThrow<ICoordinator>();
            var staticResourceManager = serviceProvider.GetServiceOrThrow<IStaticResourceManager>();
            // The converter is read on the model side, then merged on the UI thread only if that
            // task ran to completion.
            var currentCalendarsTask = coordinator.ScheduleOnModel<General.CalendarConverter>
                (() => staticResourceManager.CalendarConverter, TaskCreationOptions.None);
            coordinator.ContinueOnUI(currentCalendarsTask, calendarConverter =>
                {
                    foreach (var mapping in calendarConverter as Dictionary<string, string>)
                    {
                        // The converter's keys become values, so its entries run from name to code
                        // and are flipped here. A code that is already present, such as one of the
                        // fixed three, has its name overwritten.
                        _codedCalendarToDisplayNameMap[mapping.Value] = mapping.Key;
                    }
                    
                    // Both properties are raised so the list and the shown name pick up the newly
                    // known names.
                    OnPropertyChanged(AvailableChartCalendarsPropertyName);
                    OnPropertyChanged(SelectedCalendarPropertyName);
                }, TaskContinuationOptions.OnlyOnRanToCompletion);

            // Each part of the date range is bound so that every edit reaches each series entry at
            // once rather than waiting for EndEdit.
            DateRangeParameter.StartDateParameter.Bind(p => p.StartDate, _ =>
            {
                OnStartDateChange();
            }, true);

            DateRangeParameter.EndDateParameter.Bind(p => p.EndDate, _ =>
            {
                OnEndDateChange();
            }, true);

            DateRangeParameter.FrequencyParameter.Bind(p => p.Frequency, _ =>
            {
                OnFrequencyChange();
            }, true);

            _selectedCalendarSetting.ValueChanged += OnSelectedCalendarSettingChange;
        }

        

        /// <summary>
        /// The historical calendar
        /// </summary>
        private string _historicalCachedCalendar;

		private readonly ChartDateRangeViewModel _dateRangeParameter;
		private readonly ChartProxy _chartProxy;

		private void OnStartDateChange()
        {
            foreach (var series in SeriesListViewModel.Entries)
            {
                series.SeriesFrequency.DateRangeStart = DateRangeParameter.StartDateParameter.StartDate;
            }
        }

        private void OnEndDateChange()
        {
            foreach (var series in SeriesListViewModel.Entries)
            {
                series.SeriesFrequency.DateRangeEnd = DateRangeParameter.EndDateParameter.EndDate;
            }
        }

        private void OnFrequencyChange()
        {
            CalendarEnabled = DateRangeParameter.FrequencyParameter.Frequency.Type != General.FrequencyType.Intraday;

            if (!CalendarEnabled)
            {
                // Going to intraday forces LOCAL. Because CalendarEnabled is already false, the
                // change handler does not cache LOCAL, so a later switch to Daily restores the
                // earlier code, e.g. FIVEDAY.
                _selectedCalendarSetting.Value = "LOCAL";
            }
            else
            {
                _selectedCalendarSetting.Value = _historicalCachedCalendar;
            }
        }

        private void OnSelectedCalendarSettingChange(object sender, ValueChangedEventArgs<string> args)
        {
            // Only selections made while the calendar is enabled are remembered, which keeps the
            // forced LOCAL out of the cache.
            if (CalendarEnabled)
            {
                this._historicalCachedCalendar = args.NewValue;
            }

        }

        #region IEditableObject Implementation

        public void BeginEdit()
        {
        }

        public void EndEdit()
        {
            _chartProxy.IsBatchUpdatingSeriesFrequencies = true;
            
            //prepare current frequencies for re-calculating
            var currentFreqs = new List<KeyValuePair<string, string>>(); 
            // The series' names and their resolved frequency ids are recorded before anything is
            // applied, so the recalculation below receives the frequencies in force before the
            // edit.
            SeriesListViewModel.Entries.ForEach(k =>
            {
                currentFreqs.Add(new KeyValuePair<string, string>(k.Series.Name,
                    k.Series.GetFullyResolvedFrequency().Id));
            });

            var tasks = new List<Task>
            {
               DateRangeParameter.ApplyAsync(),
               SeriesListViewModel.Apply()
            };
            // The calendar is sent only when it is enabled, so the LOCAL forced by an intraday
            // frequency is not pushed to the chart.
            if (CalendarEnabled)
            {
                tasks.Add(_chartProxy.SetCalendarAsync(this._selectedCalendarSetting.Value));
            }
            // ContinueWhenAll runs once every task has finished, faulted or not. The series are
            // then recalculated against the frequency snapshot, followed by a chart update.
            // EndEdit returns without waiting for any of this.
            Task.Factory.ContinueWhenAll(tasks.ToArray(), a =>
            {
                _chartProxy.RecalculateSeriesForFrequencyChangeAsync(currentFreqs)
                    .Then(_chartProxy.UpdateAsync);
            });

        }

        public void CancelEdit()
        {
        }

        #endregion
    }

}
