/*
 * Models chart frequencies as interned objects: FrequencyUnit is a kind of period (ticks, seconds,
 * daily, fiscal quarter and so on), and FrequencySetting pairs a unit with an interval count. Each
 * class keeps a static, lock-protected dictionary, so each (id, type) unit and each (interval,
 * unit) setting exists only once, and the code compares them with ==. Strings such as "5TM" are
 * parsed into intraday settings, and any other string becomes a historical unit looked up by id.
 * Resolved ids, display text, ordering and time periods are all derived from the unit's fields.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Globalization;

using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Utilities;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General
{
	[JsonConverter(typeof(FrequencyJsonConverter))]
	public class FrequencySetting
	{
		/// <summary>
		/// This dictionary must stay declared above the static settings below, because static
		/// initializers run in textual order and each of them calls GetOrCreate, which uses it.
		/// </summary>
		private static IDictionary<Tuple<int, FrequencyUnit>, FrequencySetting> _allCreatedFrequencies = new Dictionary<Tuple<int, FrequencyUnit>, FrequencySetting>();
		public static IEnumerable < FrequencySetting> DefaultHistoricalFrequencySettings => new[] { Automatic, Daily, Weekly, WeekToDate, Monthly, MonthToDate, FiscalQuarterly, CalendarQuarterly, QuarterlyToDate, FiscalYearly, CalendarYearly, YearToDate };
		/// <summary>
		/// Each read builds a new array, but the elements are the same interned instances on every
		/// read. The list starts with the historical Automatic setting, not AutomaticIntraday.
		/// </summary>
		public static IEnumerable<FrequencySetting> DefaultIntradayFrequencySettings => new[] { Automatic, GetOrCreate(FrequencyUnit.Seconds, 1), GetOrCreate(FrequencyUnit.Seconds, 5), GetOrCreate(FrequencyUnit.Seconds, 10), GetOrCreate(FrequencyUnit.Seconds, 15), GetOrCreate(FrequencyUnit.Seconds, 30), GetOrCreate(FrequencyUnit.Minutes, 1), GetOrCreate(FrequencyUnit.Minutes, 2), GetOrCreate(FrequencyUnit.Minutes, 5), GetOrCreate(FrequencyUnit.Minutes, 10), GetOrCreate(FrequencyUnit.Minutes, 15), GetOrCreate(FrequencyUnit.Minutes, 30), GetOrCreate(FrequencyUnit.Hours, 1), GetOrCreate(FrequencyUnit.Hours, 2), GetOrCreate(FrequencyUnit.Hours, 4) };
		public readonly static FrequencySetting ChartFrequency = GetOrCreate(FrequencyUnit.ChartFrequency, 1);
		public readonly static FrequencySetting Ticks = GetOrCreate(FrequencyUnit.Ticks, 1);
		public readonly static FrequencySetting Seconds = GetOrCreate(FrequencyUnit.Seconds, 1);
		public readonly static FrequencySetting Minutes = GetOrCreate(FrequencyUnit.Minutes, 1);
		public readonly static FrequencySetting Hours = GetOrCreate(FrequencyUnit.Hours, 1);
		public readonly static FrequencySetting AutomaticIntraday = GetOrCreate(FrequencyUnit.AutomaticIntraday, 1);

		public readonly static FrequencySetting Daily = GetOrCreate(FrequencyUnit.Daily, 1);
		public readonly static FrequencySetting Weekly = GetOrCreate(FrequencyUnit.Weekly, 1);
		public readonly static FrequencySetting WeekToDate = GetOrCreate(FrequencyUnit.WeekToDate, 1);
		public readonly static FrequencySetting Monthly = GetOrCreate(FrequencyUnit.Monthly, 1);
		public readonly static FrequencySetting MonthToDate = GetOrCreate(FrequencyUnit.MonthToDate, 1);
		public readonly static FrequencySetting QuarterlyToDate = GetOrCreate(FrequencyUnit.QuarterlyToDate, 1);
		public readonly static FrequencySetting FiscalQuarterly = GetOrCreate(FrequencyUnit.FiscalQuarterly, 1);
		public readonly static FrequencySetting CalendarQuarterly = GetOrCreate(FrequencyUnit.CalendarQuarterly, 1);
		public readonly static FrequencySetting FiscalSemiAnnually = GetOrCreate(FrequencyUnit.FiscalSemiAnnually, 1);
		public readonly static FrequencySetting YearToDate = GetOrCreate(FrequencyUnit.YearToDate, 1);
		public readonly static FrequencySetting FiscalYearly = GetOrCreate(FrequencyUnit.FiscalYearly, 1);
		public readonly static FrequencySetting CalendarYearly = GetOrCreate(FrequencyUnit.CalendarYearly, 1);
		public readonly static FrequencySetting Automatic = GetOrCreate(FrequencyUnit.Automatic, 1);
		public readonly static FrequencySetting Blank = GetOrCreate(FrequencyUnit.Blank, 1);

		/// <summary>
		/// Because settings are interned, a reference comparison with Blank is enough.
		/// </summary>
		public static bool IsNullOrBlank(FrequencySetting val)
		{
			return (val == null || val == Blank);
		}

		/// <summary>
		/// Intraday parsing is tried first, and the historical lookup runs only if it fails. For
		/// example, "D" is shorter than two characters, so GetIntradayFrequency returns null and
		/// FrequencyUnit.GetOrCreate("D") returns the existing Daily unit. A null string ends up as
		/// the Blank setting.
		/// </summary>
		public static FrequencySetting GetOrCreate(string fqlFrequency)
		{
            var freq = GetIntradayFrequency(fqlFrequency);
            if(freq != null)
			{
                return freq;
            }
            return GetOrCreate(FrequencyUnit.GetOrCreate(fqlFrequency));
        }

        /// <summary>
        /// After upper-casing, the last two characters are the unit id and everything before them
        /// is the interval; an empty prefix means 1. For example, "5tm" becomes "5TM", with
        /// interval 5 and unit "TM", giving the 5-minute setting, and "TS" gives the 1-second
        /// setting. Null is returned when the converted prefix equals NA.Val or when the suffix
        /// matches none of the four intraday ids, which lets the caller fall back to historical
        /// parsing.
        /// </summary>
        private static FrequencySetting GetIntradayFrequency(string freq)
        {
            if (string.IsNullOrEmpty(freq))
            {
                return null;
            }
            // The upper-casing matters because the suffix is compared with == against the
            // upper-case ids "T0", "TS", "TM" and "TH".
            freq = freq.ToUpper(CultureInfo.InvariantCulture);
            if (freq.Length < 2)
            {
                return null;
            }
            string intervalPart = freq.Substring(0, freq.Length - 2);
            string freqUnitPart = freq.Substring(freq.Length - 2);
            if (string.IsNullOrEmpty(intervalPart))
            {
                intervalPart = "1";
            }
            int interval = NaConvert.Convert<int>(intervalPart);
            if (interval == NA.Val)
            {
                return null;
            }
            // The tick unit ignores the parsed interval, so "3T0" still yields the single tick
            // setting.
            if (freqUnitPart == FrequencyUnit.Ticks.Id)
            {
                return GetOrCreate(FrequencyUnit.Ticks, 1);
            }
            else if (freqUnitPart == FrequencyUnit.Seconds.Id)
            {
                return GetOrCreate(FrequencyUnit.Seconds, interval);
            }
            else if (freqUnitPart == FrequencyUnit.Minutes.Id)
            {
                return GetOrCreate(FrequencyUnit.Minutes, interval);
            }
            else if (freqUnitPart == FrequencyUnit.Hours.Id)
            {
                return GetOrCreate(FrequencyUnit.Hours, interval);
            }
            return null;
        }

		/// <summary>
		/// Ticks are forced to interval 1 so that every tick request shares one instance. Lookup
		/// and insertion happen under the same lock, so concurrent callers asking for the same pair
		/// get the same object. Otherwise the interval is stored as given, without being compared
		/// to the unit's MaxInterval.
		/// </summary>
		public static FrequencySetting GetOrCreate(FrequencyUnit freq, int interval = 1)
		{
			Contract.Requires(null != freq);
			if (FrequencyUnit.Ticks == freq)
			{
				interval = 1;
			}
			lock (_allCreatedFrequencies)
			{
				FrequencySetting freqSet = null;
				// FrequencyUnit does not override Equals, so the tuple key matches on the interned
				// unit instance plus the interval.
				var thisInstanceId = new Tuple<int, FrequencyUnit>(interval, freq);
				return (_allCreatedFrequencies.TryGetValue(thisInstanceId, out freqSet))
					? freqSet
					: (_allCreatedFrequencies[thisInstanceId] = new FrequencySetting(freq, interval));
			}
		}

		public int Interval => _interval;
		public FrequencyUnit FreqUnit => _frequencyUnit;
		public string Id => FreqUnit.Id;
		/// <summary>
		/// The value is cached in _resolvedId, which the constructor sets to empty. Historical
		/// units and ticks resolve to the bare unit id. Other intraday units are prefixed with the
		/// interval: interval 15 with Minutes gives "15TM", the same form that GetIntradayFrequency
		/// parses back. Any type that is neither Historical nor Intraday throws.
		/// </summary>
		public string ResolvedId
		{
			get
			{
				if (!string.IsNullOrEmpty(_resolvedId))
				{
					return _resolvedId;
				}
				if (FrequencyType.Historical == Type)
				{
					_resolvedId = FreqUnit.Id;
				}
				else if (FrequencyType.Intraday == Type)
				{
					if (FrequencyUnit.Ticks == FreqUnit)
					{
						_resolvedId = FreqUnit.Id;
					}
					else
					{
						_resolvedId = string.Concat(_interval, FreqUnit.Id);
					}
				}
				else
				{
					throw new InvalidOperationException("Invalid frequency type");
				}
				return _resolvedId;
			}
		}
		public string LogDescription => _frequencyUnit.LogDescription;
		/// <summary>
		/// The interval is shown only when the unit's MaxInterval differs from 1, which among the
		/// predefined units means seconds, minutes and hours. A 5-minute setting gives "5 Min",
		/// Daily gives "D" (its short name falls back to its id), and Ticks gives "Tic".
		/// </summary>
		public string ShortDisplayDescription => FrequencyUnit.DefaultInterval != _frequencyUnit.MaxInterval ? string.Format("{0} {1}", Interval, _frequencyUnit.ShortName) : _frequencyUnit.ShortName;
		public string DisplayDescription => FrequencyUnit.DefaultInterval != _frequencyUnit.MaxInterval ? string.Format("{0} {1}", this.Interval, _frequencyUnit.DisplayName) : _frequencyUnit.DisplayName;
		public bool IsFiscalFrequency => _frequencyUnit.IsFiscal;
		public FrequencyType Type => _frequencyUnit.Type;
		public int MaxIntervals => _frequencyUnit.MaxInterval;
		/// <summary>
		/// FrequencyUnit.GetPeriod returns fixed values for historical units and ticks instead of a
		/// computed length.
		/// </summary>
		internal TimeSpan GetPeriod() => _frequencyUnit.GetPeriod(Interval);

		/// <summary>
		/// Both comparisons use only the unit's SortValue and ignore Interval, so 1-second and
		/// 30-second settings are not less than each other. Blank and parsed units have sort value
		/// -1 and sort below all the others.
		/// </summary>
		public bool IsLessThan(FrequencySetting other)
		{
			Contract.Requires(null != other);
			return _frequencyUnit.SortValue < other._frequencyUnit.SortValue;
		}

		public bool IsGreaterThanOrEqualTo(FrequencySetting other)
		{
			Contract.Requires(null != other);
			return _frequencyUnit.SortValue >= other._frequencyUnit.SortValue;
		}

		private FrequencySetting(FrequencyUnit freq, int interval)
		{
			Contract.Requires(null != freq);
			_resolvedId = string.Empty;
			_frequencyUnit = freq;
			_interval = interval;
		}

		/// <summary>
		/// Reference comparison against the two interned automatic settings.
		/// </summary>
		public bool IsAutomatic()
		{
			return (this == Automatic || this == AutomaticIntraday);
		}

		public bool IsTickFrequency()
		{
			return FrequencyUnit.Ticks == FreqUnit;
		}

		/// <summary>
		/// This method and IsValidAcrossDateRollovers return false only for the tick unit.
		/// </summary>
		public bool GuaranteesUniqueValues()
		{
			return !(FrequencyUnit.Ticks == FreqUnit);
		}

		public bool IsValidAcrossDateRollovers()
		{
			return !(FrequencyUnit.Ticks == FreqUnit);
		}

		public bool IsIntraday()
		{
			return FrequencyType.Intraday == Type;
		}

		/// <summary>
		/// Swaps between the historical and intraday automatic settings; the caller must pass an
		/// automatic setting.
		/// </summary>
		public FrequencySetting ToggleAutoType()
		{
			Contract.Requires(IsAutomatic());
			return this == Automatic ? AutomaticIntraday : Automatic;
		}

		private readonly FrequencyUnit _frequencyUnit;
		private readonly int _interval;
		/// <summary>
		/// Empty until ResolvedId fills it, and every computation for a given instance yields the
		/// same string.
		/// </summary>
		private string _resolvedId;
	}

	/// <summary>
	///  Singletonize all graph frequencies
	///  uses a dictionary of id and type to frequencies
	/// </summary>
	public sealed class FrequencyUnit
	{
		private readonly string _shortName;
		private readonly string _logName;

		/// <summary>
		/// Like the settings dictionary, this must stay above the unit fields, whose initializers
		/// call GetOrCreate. The key includes the type, so one id can exist once as Historical and
		/// once as Intraday.
		/// </summary>
		private static readonly IDictionary<Tuple<string, FrequencyType>, FrequencyUnit> _existingIds = new Dictionary<Tuple<string, FrequencyType>, FrequencyUnit>();

		public static IEnumerable<FrequencyUnit> DefaultHistoricalFrequencies => new[] { Automatic, Daily, Weekly, WeekToDate, Monthly, MonthToDate, FiscalQuarterly, CalendarQuarterly, QuarterlyToDate, FiscalYearly, CalendarYearly, YearToDate };
		public static IEnumerable<FrequencyUnit> DefaultIntradayFrequencies => new[] { Automatic, Ticks, Seconds, Minutes, Hours };

		/// <summary>
		/// The arguments are id, display name, log name, short name, type, maximum interval and
		/// sort value. Sort values rise from ticks (0) through hours (3) to calendar yearly (15),
		/// and the two automatic units follow at 16 and 17.
		/// </summary>
		public readonly static FrequencyUnit Ticks = GetOrCreate("T0", GeneralResources.AllTicks, "Tic", "Tic", FrequencyType.Intraday, 1, 0);
		public readonly static FrequencyUnit Seconds = GetOrCreate("TS", GeneralResources.Seconds, "Sec", "Sec", FrequencyType.Intraday, 59, 1);
		public readonly static FrequencyUnit Minutes = GetOrCreate("TM", GeneralResources.Minutes, "Min", "Min", FrequencyType.Intraday, 59, 2);
		public readonly static FrequencyUnit Hours = GetOrCreate("TH", GeneralResources.Hours, "Hrs", "Hrs", FrequencyType.Intraday, 23, 3);

		/// <summary>
		/// Historical units pass a null short name, so the constructor uses the id as their short
		/// name.
		/// </summary>
		public readonly static FrequencyUnit Daily = GetOrCreate("D", GeneralResources.Daily, "D", null, FrequencyType.Historical, 1, 4);
		public readonly static FrequencyUnit Weekly = GetOrCreate("W", GeneralResources.Weekly, "W", null, FrequencyType.Historical, 1, 5);
		public readonly static FrequencyUnit WeekToDate = GetOrCreate("WTD", GeneralResources.WeekToDate, "WTD", null, FrequencyType.Historical, 1, 6);
		public readonly static FrequencyUnit Monthly = GetOrCreate("M", GeneralResources.Monthly, "M", null, FrequencyType.Historical, 1, 7);
		public readonly static FrequencyUnit MonthToDate = GetOrCreate("MTD", GeneralResources.MonthToDate, "MTD", null, FrequencyType.Historical, 1, 8);
		public readonly static FrequencyUnit QuarterlyToDate = GetOrCreate("QTD", GeneralResources.QuarterToDate, "QTD", null, FrequencyType.Historical, 1, 9);
		public readonly static FrequencyUnit FiscalQuarterly = GetOrCreate("FQ", GeneralResources.FiscalQuarter, "FQ", null, FrequencyType.Historical, 1, 10, true);
		public readonly static FrequencyUnit CalendarQuarterly = GetOrCreate("CQ", GeneralResources.CalendarQuarter, "CQ", null, FrequencyType.Historical, 1, 11);
		public readonly static FrequencyUnit FiscalSemiAnnually = GetOrCreate("FSA", GeneralResources.FiscalSemiAnnual, "FSA", null, FrequencyType.Historical, 1, 12, true);
		public readonly static FrequencyUnit YearToDate = GetOrCreate("YTD", GeneralResources.YearToDate, "YTD", null, FrequencyType.Historical, 1, 13);
		public readonly static FrequencyUnit FiscalYearly = GetOrCreate("FY", GeneralResources.FiscalYearly, "FY", null, FrequencyType.Historical, 1, 14, true);
		public readonly static FrequencyUnit CalendarYearly = GetOrCreate("CY", GeneralResources.CalendarYearly, "CY", null, FrequencyType.Historical, 1, 15);
		public readonly static FrequencyUnit Automatic = GetOrCreate("A", GeneralResources.Auto, "Auto", "Auto", FrequencyType.Historical, 1, 16);
		public readonly static FrequencyUnit AutomaticIntraday = GetOrCreate("Intraday Auto", GeneralResources.Auto, "Auto", "Auto", FrequencyType.Intraday, 1, 17);

		/// <summary>
		/// Blank has an empty id and sort value -1. A null id passed to either GetOrCreate, or an
		/// empty id with the Historical type, resolves to this instance.
		/// </summary>
		public readonly static FrequencyUnit Blank = GetOrCreate("", "", "", "Blank", FrequencyType.Historical, 1, -1);

		/// <summary>
		/// ChartFrequency shares sort value 0 with Ticks, so neither is less than the other.
		/// </summary>
		public readonly static FrequencyUnit ChartFrequency = GetOrCreate("Chart Frequency", GeneralResources.ChartFrequency, "ChartFreq", "Chart Freq", FrequencyType.Historical, 1, 0);
		/// <summary>
		/// Creates units for ids not known in advance: every name equals the id, the maximum
		/// interval is 1 and the sort value is -1. An id that already exists returns the predefined
		/// unit, so "M" gives Monthly with its resource display name.
		/// </summary>
		public static FrequencyUnit GetOrCreate(string id, FrequencyType type = FrequencyType.Historical)
		{
			return id == null ? Blank : GetOrCreate(id, id, id, id, type, 1, -1);
		}

		/// <summary>
		/// When the key already exists, every other argument is ignored and the first registered
		/// unit wins.
		/// </summary>
		private static FrequencyUnit GetOrCreate(string id, string displayName, string logName, string shortName, FrequencyType type, int maxIntervals, int sortValue, bool isFiscal = false)
		{
			if (null == id)
			{
				return Blank;
			}
			lock (_existingIds)
			{
				var key = new Tuple<string, FrequencyType>(id, type);
				FrequencyUnit extant = null;
				if (_existingIds.TryGetValue(key, out extant))
				{
					return extant;
				}
				extant = new FrequencyUnit(id, displayName, logName, shortName, type, maxIntervals, sortValue, isFiscal);
				_existingIds.Add(key, extant);
				return extant;
			}
		}

		public static int DefaultInterval => 1;

		public string Id => _id;
		public string DisplayName => _displayName;
		public FrequencyType Type => _type;
		public int SortValue => _sortValue;
		public bool IsFiscal => _isFiscal;
		public int MaxInterval => _maxIntervals;
		public string ShortName => _shortName;
		public string LogDescription => _logName;

		/// <summary>
		/// Historical units report TimeSpan.MaxValue and ticks report TimeSpan.MinValue. Seconds,
		/// minutes and hours scale the interval, so interval 5 on Seconds gives 5 seconds. Any
		/// other intraday unit, such as AutomaticIntraday, gives TimeSpan.Zero.
		/// </summary>
		internal TimeSpan GetPeriod(int interval)
		{
			if (FrequencyType.Historical == _type)
			{
				return TimeSpan.MaxValue;
			}
			if (Seconds.Id == _id)
			{
				return TimeSpan.FromSeconds(interval);
			}
			if (Minutes.Id == _id)
			{
				return TimeSpan.FromMinutes(interval);
			}
			if (Hours.Id == _id)
			{
				return TimeSpan.FromHours(interval);
			}
			if (Ticks.Id == _id)
			{
				return TimeSpan.MinValue;
			}
			return TimeSpan.Zero;
		}

		private readonly string _displayName;
		private readonly string _id;
		private readonly FrequencyType _type;
		private readonly int _sortValue;
		private readonly int _maxIntervals;
		private readonly bool _isFiscal;
		/// <summary>
		/// A null shortName falls back to the id, which is how historical units get "D", "W" and so
		/// on.
		/// </summary>
		private FrequencyUnit(string id, string displayName, string logName, string shortName = null, FrequencyType type = FrequencyType.Historical, int maxIntervals = 1, int sortValue = -1, bool isFiscal = false)
		{
			_id = id;
			_type = type;
			_displayName = displayName;
			_sortValue = sortValue;
			_maxIntervals = maxIntervals;
			_isFiscal = isFiscal;
			_shortName = shortName ?? id;
			_logName = logName;
		}
	};

}
