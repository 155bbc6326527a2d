/*
 * Backs a date widget in which the user picks a context-relative date, optionally with a fixed
 * time of day. Dates holds the choices, and index 0 is a slot that the date picker overwrites.
 * Time keeps a fixed dummy date plus a time of day, shown in the host time zone.
 * GetUserSelectedDateTime combines the date with that time converted to UTC when UseFixedTime is
 * on, and SetUserSelectedDateTime splits a model date back into those parts. Changes to the time,
 * UseFixedTime or the selected date raise SelectedDateChanged. ResolveDates resolves the selected
 * date through a service and, on success, shows an absolute result in the picker.
 */
using GalaSoft.MvvmLight.Command;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.Model.Serialization;

namespace BelreVo.Platform.Application.ICS.Application.Controls.DateControls
{
	public class DateWidgetViewModel : ViewModelBase
	{
		public static readonly string SelectedDatePickerDatePropertyName = "SelectedDatePickerDate";
		public static readonly string SelectedDatePropertyName = "SelectedDate";
		public static readonly string DatesPropertyName = "Dates";

		private const string UseFixedTimePropertyName = "UseFixedTime";
		private const string TimePropertyName = "Time";
		private const string RelevantFrequencyPropertyName = "RelevantFrequency";
		private const string SupportsFixedTimeOverridePropertyName = "SupportsFixedTimeOverride";
		private const string CanDisableFixedTimePropertyName = "CanDisableFixedTime";

		private readonly ObservableCollectionProperty<ContextRelativeDate> _dates;
		private readonly ObservableProperty<ContextRelativeDate> _selectedDate;
		private readonly ObservableProperty<DateTime> _selectedDatePickerDate;
		private readonly ObservableProperty<DateTime> _time;
		private readonly ObservableProperty<string> _dateFormat;
		private readonly ComputedProperty<bool> _showTime;
		private readonly ComputedProperty<bool> _supportsFixedTimeOption;
		private readonly StrongRelayCommand _resolveDates;
		private readonly ObservableProperty<FrequencySetting> _relevantFrequency;
		private readonly ObservableProperty<bool> _supportsFixedTimeOverride;
		private readonly ObservableProperty<bool> _useFixedTime;
		private readonly ObservableProperty<bool> _canDisableFixedTime;
		private readonly RelayCommand<bool> _setUseFixedTimeCommand;

		/// <summary>
		/// Unlike the other state, this is a plain field and is not wrapped in an observable
		/// property.
		/// </summary>
		private bool _isEnabled;

		public ICommand SetUseFixedTimeCommand
		{
			get { return _setUseFixedTimeCommand; }
		}

		/// <summary>
		/// This is the target of SetUseFixedTimeCommand, and the bool comes from the command
		/// parameter.
		/// </summary>
		private void ToggleUseFixedTime(bool val)
		{
			UseFixedTime = val;
		}

		public bool UseFixedTime
		{
			get { return _useFixedTime.Value; }
			set { _useFixedTime.Value = value; }
		}

		public bool SupportsFixedTimeOption
		{
			get { return _supportsFixedTimeOption.Value; }
		}

		public bool SupportsFixedTimeOverride
		{
			get { return _supportsFixedTimeOverride.Value; }
			set { _supportsFixedTimeOverride.Value = value; }
		}

		public bool CanDisableFixedTime
		{
			get { return _canDisableFixedTime.Value; }
			set { _canDisableFixedTime.Value = value; }
		}

		public event EventHandler SelectedDateChanged;

		public DateTime DefaultTime
		{
			// Every Time value keeps this fixed date, so only the time of day ever varies between
			// values.
			get{ return DateTime.MinValue + TimeSpan.FromDays(5); }
		}

		public DateWidgetViewModel(IEnumerable<ContextRelativeDate> contextRelativeDates, ContextRelativeDate selectedDate, IServiceProvider provider)
			: this(contextRelativeDates, selectedDate, FrequencySetting.Blank, provider) { }

		public DateWidgetViewModel(IEnumerable<ContextRelativeDate> contextRelativeDates, ContextRelativeDate selectedDate, FrequencySetting relevantFrequency, IServiceProvider provider)
			: base(provider)
		{
			_isEnabled = true;
			// Copies the input into a list, keeping the order in which it was passed.
			var sortedContextRelativeDates = contextRelativeDates.ToList();
			DateType dateType = selectedDate.DateType;

			_setUseFixedTimeCommand = new RelayCommand<bool>(ToggleUseFixedTime);
			_selectedDate = CreateProperty(SelectedDatePropertyName, selectedDate);
			_dates = CreateCollection(DatesPropertyName, sortedContextRelativeDates);
			_time = CreateProperty(TimePropertyName, DefaultTime);
			TimeSpan time;
			// If the selected date carries a time, that time is treated as UTC and converted to
			// the host zone for display. AssembleDateTime reverses this conversion.
			if (selectedDate.TryGetTime(out time))
			{
				Time = DefaultTime + time;
				Time = Time.ConvertTimeOfDayOnlyFromUtc(CurrentTimeZone());
			}
			_relevantFrequency = CreateProperty(RelevantFrequencyPropertyName, relevantFrequency);
			_supportsFixedTimeOverride = CreateProperty(SupportsFixedTimeOverridePropertyName, true);
			// This reads SelectedDate, so _selectedDate has to be created before this line.
			_useFixedTime = CreateProperty(UseFixedTimePropertyName, SelectedDate.IsFixedTime);

			// The computed properties are registered against the named properties they read, which
			// is why those properties are created above.
			_supportsFixedTimeOption = ComputeProperty("SupportsFixedTimeOption", ComputeSupportsFixedTimeOption);
			_supportsFixedTimeOption.AddDependency(this, RelevantFrequencyPropertyName);
			_supportsFixedTimeOption.AddDependency(this, SupportsFixedTimeOverridePropertyName);

			_showTime = ComputeProperty("ShowTime", ComputeShowTime);
			_showTime.AddDependency(this, RelevantFrequencyPropertyName);
			_showTime.AddDependency(this, UseFixedTimePropertyName);

			_selectedDatePickerDate = CreateProperty(SelectedDatePickerDatePropertyName, DateTime.Now);
			_resolveDates = new StrongRelayCommand(FireOffBoxDateFetch);

			_dateFormat = CreateProperty("DateFormat", provider.GetServiceOrThrow<IHostSettingsService>().DateFormat.DotNetFormatString);

			// A Relative date, or a Contextual date whose enum is not None, gets today's date in
			// slot 0. An Absolute date, or a Contextual date with None, puts the selected date
			// itself there.
			if (dateType == DateType.Relative || (dateType == DateType.Contextual && selectedDate.DateEnum != ContextRelativeDateEnum.None))
			{
				//edge case for Relative Dates and input dates (CRD other than NA) should always show Today's date since it will be resolved client side
				_dates.Insert(0, new ContextRelativeDate(DateTime.Now));
			}
			else
			{
				//add on the item that was chosen, always add the user selected item to the list
				_dates.Insert(0, selectedDate);
			}

			_canDisableFixedTime = CreateProperty(CanDisableFixedTimePropertyName, true);

			// These handlers are attached last, so the assignment to Time earlier in the
			// constructor raises no SelectedDateChanged.
			_time.ValueChanged += (__, _) => RaiseSelectedDateChanged();
			_useFixedTime.ValueChanged += (_, __) => RaiseSelectedDateChanged();
			_selectedDate.ValueChanged += (_, __) => RaiseSelectedDateChanged();

			IsEnabled = true;
		}

		private bool ComputeSupportsFixedTimeOption()
		{
			// The override acts as a master switch. With it on, the option is offered only for
			// intraday frequencies.
			if (!SupportsFixedTimeOverride) return false;
			return RelevantFrequency.IsIntraday();
		}

		private ContextRelativeDate AssembleDateTime()
		{
			// With a fixed time, the result is rebuilt from the date string plus the time of day
			// converted back to UTC. Without one, the selected date is returned as it is and Time
			// is ignored.
			if (UseFixedTime)
				return new ContextRelativeDate(
					SelectedDate.GetFqlCompliantString(),
					Time.ConvertTimeOfDayOnlyToUtc(CurrentTimeZone()).TimeOfDay);
			else
				return SelectedDate;
		}

		private bool ComputeShowTime()
		{
			// This checks FreqUnit.Type directly and does not consult SupportsFixedTimeOverride,
			// so it can be true even when SupportsFixedTimeOption is false.
			return RelevantFrequency.FreqUnit.Type == FrequencyType.Intraday && UseFixedTime;
		}

		private void RaiseSelectedDateChanged()
		{
			// The handler is copied to a local first, so an unsubscribe between the null check and
			// the call cannot cause a null invocation.
			var evt = SelectedDateChanged;
			if (evt != null) evt(this, EventArgs.Empty);
		}

		public NotifyingReadOnlyObservableCollection<ContextRelativeDate> Dates
		{
			get { return _dates.Value; }
		}

		public DateTime SelectedDatePickerDate
		{
			get { return _selectedDatePickerDate.Value; }
			set
			{
				_selectedDatePickerDate.Value = value;
				// A picked date replaces slot 0 and becomes the selection, so the list always
				// holds the latest picker value.
				_dates[0] = new ContextRelativeDate(value);
				SelectedDate = _dates[0];
			}
		}

		public string DateFormat
		{
			get { return _dateFormat.Value; }
			set { _dateFormat.Value = value; }
		}

		public DateTime Time
		{
			get { return _time.Value; }
			set
			{
				//Use dummy date to get the correct time
				//We only want the time set not the date so that the
				//utc date does not change when changed to a different timezone
				_time.Value = DefaultTime + value.TimeOfDay;
			}
		}

		public bool ShowTime
		{
			get { return _showTime.Value; }
		}

		public ContextRelativeDate SelectedDate
		{
			get { return _selectedDate.Value; }
			set
			{
				// A value whose string form is null or empty is ignored, and the previous
				// selection stays in place.
				if (string.IsNullOrEmpty(value.ToString())) { return; }
				_selectedDate.Value = value;
			}
		}

		private TimeZoneInfo CurrentTimeZone()
		{
			return this.Services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
		}

		public ContextRelativeDate GetUserSelectedDateTime()
		{
			return AssembleDateTime();
		}

		public void SetUserSelectedDateTime(ContextRelativeDate dateFromModel)
		{
			TimeSpan time;
			// A model date that carries a time is split into a date-only selection plus a local
			// Time, with fixed time turned on. Any other date resets Time to DefaultTime and turns
			// fixed time off. Each assignment can raise SelectedDateChanged.
			if (dateFromModel.TryGetTime(out time))
			{
				var date = dateFromModel.GetFqlCompliantString();
				SelectedDate = new ContextRelativeDate(date); //Must remove time, because the ticks will follow through
				Time = (DefaultTime + time).ConvertTimeOfDayOnlyFromUtc(CurrentTimeZone());
				UseFixedTime = true;
			}
			else
			{
				SelectedDate = dateFromModel;
				Time = DefaultTime;
				UseFixedTime = false;
			}
		}

		internal FrequencySetting RelevantFrequency
		{
			get { return _relevantFrequency.Value; }
			set { _relevantFrequency.Value = value; }
		}

		public bool IsEnabled
		{
			get { return _isEnabled; }
			set { _isEnabled = value; }
		}

		public ICommand ResolveDates
		{
			get { return _resolveDates; }
		}

		private void FireOffBoxDateFetch()
		{
			var resolver = this.Services.GetServiceOrThrow<IDateResolutionService>();
			Task<ContextRelativeDate> task = resolver.ResolveDateAsync(SelectedDate);
			var coordinator = this.Services.GetServiceOrThrow<ICoordinator>();

			// The continuation runs on the UI thread only when the task completes successfully, so
			// a faulted or cancelled resolution leaves the picker unchanged.
			coordinator.ContinueOnUI(task, (dates) =>
			{
				var resultDateParsed = DateTime.MinValue;
				// Only an Absolute result whose string parses as yyyyMMdd updates the picker.
				if (dates.DateType == DateType.Absolute && DateTime.TryParseExact(dates.GetFqlCompliantString(), "yyyyMMdd", null, DateTimeStyles.None, out resultDateParsed))
				{
					// This writes the backing property directly, so unlike the
					// SelectedDatePickerDate setter it neither replaces slot 0 nor changes
					// SelectedDate.
					_selectedDatePickerDate.Value = resultDateParsed;
				}

			}, TaskContinuationOptions.OnlyOnRanToCompletion);
		}
	}
}
