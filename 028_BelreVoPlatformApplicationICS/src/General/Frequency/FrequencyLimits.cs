/*
 * Turns JSON with an integer "Record Limit" and a "Day Limits" array into a list that pairs
 * intraday frequencies with the longest date range each may cover, and keeps the record limit as a
 * point budget. TryGetMinimumValidFrequency maps a range to a frequency, then coarsens its
 * interval when the point budget would be exceeded. GetMaximumPeriod maps a frequency back to the
 * range it may span. Automatic intraday frequencies come from a fixed map built in code rather
 * than from the JSON, and OfflineFailback parses the embedded FailbackJson once.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using Newtonsoft.Json.Linq;

using JetBrains.Annotations;

using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Serialization.Json;

namespace BelreVo.Platform.Application.ICS.General.Frequency
{
	public class FrequencyLimits
	{
		// ReSharper disable PossibleNullReferenceException
		private const string FailbackJson =
			@"{""Day Limits"":[{""0"":1},{""30S"":15},{""1M"":30},{""2M"":60},{""5M"":180},{""10M"":365},{""1H"":365}],""Record Limit"":25000}";
		// ReSharper restore PossibleNullReferenceException

		public static FrequencyLimits OfflineFailback
		{
			get { return _offlineFailback.Value; }
		}

		public int MaximumPoints
		{
			get { return this._maximumPoints; }
		}

		private readonly int _maximumPoints;

		/// <summary>
		/// Sorted ascending by TimePeriod, so the last entry holds the longest allowed range.
		/// </summary>
		private readonly IList<FreqPeriodPair> _frequencyToMaxPeriodMap;

		private readonly IList<FreqPeriodPair> _autoFrequencyMap;

		private FrequencyLimits(
			[NotNull] IList<FreqPeriodPair> dayLimits,
			[NotNull] IList<FreqPeriodPair> autoFrequencyMap,
			int maxPoints)
		{
			Contract.Requires(null != dayLimits);
			Contract.Requires(null != autoFrequencyMap);
			_maximumPoints = maxPoints;
			_frequencyToMaxPeriodMap = dayLimits;
			_autoFrequencyMap = autoFrequencyMap;
		}

		public static bool TryCreateFromJson(
			[NotNull] string json,
			out FrequencyLimits outVal)
		{
			Contract.Requires(null != json);
			outVal = null;
			IList<FreqPeriodPair> dayLimits, autoLimits;
			int maxPoints;
			if (TryParseFrequencyLimits(json, out dayLimits, out autoLimits, out maxPoints))
			{
				outVal = new FrequencyLimits(dayLimits, autoLimits, maxPoints);
				return true;
			}

			return false;
		}

		/// <summary>
		/// Periods rise from entry to entry and the last is TimeSpan.MaxValue, so
		/// ComputeIntradayAutomaticFrequency finds a match for any range.
		/// </summary>
		private static IList<FreqPeriodPair> CreateDefaultAutoFrequencyMap()
		{
			var oneMinute = FrequencySetting.Minutes;
			var fiveMinutes = FrequencySetting.GetOrCreate(FrequencyUnit.Minutes, 5);
			var tenMinutes = FrequencySetting.GetOrCreate(FrequencyUnit.Minutes, 10);
			var oneHour = FrequencySetting.Hours;
			var twoDays = TimeSpan.FromDays(2);
			var fiveDays = TimeSpan.FromDays(5);
			var tenDays = TimeSpan.FromDays(10);
			var map = new List<FreqPeriodPair>();
			map.Add(new FreqPeriodPair(oneMinute, twoDays));
			map.Add(new FreqPeriodPair(fiveMinutes, fiveDays));
			map.Add(new FreqPeriodPair(tenMinutes, tenDays));
			map.Add(new FreqPeriodPair(oneHour, TimeSpan.MaxValue));
			return map;
		}

		private static bool TryParseFrequencyLimits(
			[NotNull] string jsonIn,
			out IList<FreqPeriodPair> dayLimits,
			out IList<FreqPeriodPair> autoFrequency,
			out int maximumTicks)
		{
			Contract.Requires(null != jsonIn);
			dayLimits = null;
			maximumTicks = 0;

			// Set before any parse check, so the auto map is filled even when parsing fails and
			// dayLimits stays null.
			autoFrequency = CreateDefaultAutoFrequencyMap();

			JObject jsonFile;
			if (!jsonIn.TryParse(out jsonFile))
			{
				return false;
			}

			var limitTok = jsonFile["Record Limit"];
			if (null == limitTok ||
			    limitTok.Type != JTokenType.Integer)
			{
				return false;
			}

			var limit = (int) limitTok;
			maximumTicks = limit;

			var limitList = jsonFile["Day Limits"] as JArray;
			if (null == limitList)
			{
				return false;
			}

			// Repeated names keep their last value; array items that are not objects, objects
			// without properties and non-integer values are ignored, and only the first property
			// of each object is read.
			var nameToLimit = new Dictionary<string, int>();

			var freqLimitDict =
				limitList
					.Select(tok => tok as JObject)
					.Where(obj => null != obj);
			foreach (var freqLimit in freqLimitDict)
			{
				var prop = freqLimit.Properties().FirstOrDefault();
				if (null != prop)
				{
					if (prop.Value.Type == JTokenType.Integer)
					{
						var name = prop.Name;
						var potentialLimit = prop.Value.ToObject<int>();
						nameToLimit[name] = potentialLimit;
					}
				}
			}

			var unfilteredFreqSettings = new List<FreqPeriodPair>();
			foreach (var pair in nameToLimit)
			{
				var name = pair.Key;

				// Splits the leading number from the unit suffix at the last digit: "30S" gives 30
				// and "S", "10M" gives 10 and "M". A name with no digit gives an empty count and is skipped.
				var splitIndex = Array.FindLastIndex(name.ToCharArray(), char.IsDigit) + 1;

				var freqNumber = 0;

				if (int.TryParse(name.Substring(0, splitIndex), out freqNumber))
				{
					// For the failback entry "30S":15 this gives a 30-second setting with a 15-day
					// limit; "0":1 parses to count 0, which forces the tick unit whatever the
					// suffix. Suffixes other than S, M and H reach FrequencyUnit.GetOrCreate
					// unchanged.
					var freqUnitId = freqNumber != 0
						                 ? name.Substring(splitIndex, name.Length - splitIndex)
						                 : FrequencyUnit.Ticks.Id;

					var unitId = freqUnitId;
					if (freqUnitId == "S")
					{
						unitId = FrequencyUnit.Seconds.Id;
					}
					else if (freqUnitId == "M")
					{
						unitId = FrequencyUnit.Minutes.Id;
					}
					else if (freqUnitId == "H")
					{
						unitId = FrequencyUnit.Hours.Id;
					}

					var unit = FrequencyUnit.GetOrCreate(unitId, FrequencyType.Intraday);
					var freq = FrequencySetting.GetOrCreate(unit, freqNumber);
					var maxTime = TimeSpan.FromDays(pair.Value);
					unfilteredFreqSettings.Add(new FreqPeriodPair(freq, maxTime));
				}
			}

			dayLimits =
				unfilteredFreqSettings.OrderBy(freqRange => freqRange.TimePeriod)
				                      .ToList();

			return true;
		}

		/// <summary>
		/// For a setting with a one-minute period and 25000 points this gives 1 min x 25000 x 4.2 =
		/// 105000 minutes, about 72.9 days; tick and automatic-intraday units are unlimited.
		/// </summary>
		private TimeSpan GetPointLimitedRange([NotNull] FrequencySetting setting)
		{
			if (ReferenceEquals(setting.FreqUnit, FrequencyUnit.Ticks) ||
			    ReferenceEquals(setting.FreqUnit, FrequencyUnit.AutomaticIntraday))
			{
				return TimeSpan.MaxValue;
			}

			var frequencyPeriod = setting.GetPeriod();
			var periodTicks = (double) frequencyPeriod.Ticks;

			// 4-ish is a magic number to balance our 25k point limit
			if (periodTicks >= (double) TimeSpan.MaxValue.Ticks / (double) this.MaximumPoints / 4.2)
			{
				// Reached when the product below would exceed TimeSpan.MaxValue; comparing in
				// double first keeps the checked multiplication from throwing OverflowException.
				return TimeSpan.MaxValue;
			}

			return TimeSpan.FromTicks(checked((long) (frequencyPeriod.Ticks * this.MaximumPoints * 4.2)));
		}

		/// <summary>
		/// A range longer than the point-limited range grows the interval by their ratio, rounded
		/// up, keeping the unit: 100 days against 72.9 scales by about 1.37, so interval 1 becomes
		/// 2.
		/// </summary>
		private FrequencySetting AdjustIntervalToMeetPointLimit([NotNull] FrequencySetting setting, DateSpan dateRange)
		{
			var maxTimeRange = GetPointLimitedRange(setting);
			if (maxTimeRange < dateRange.TimeSpan)
			{
				var scale = (double) dateRange.TimeSpan.Ticks / (double) maxTimeRange.Ticks;
				var newInterval = checked((int) Math.Ceiling(setting.Interval * scale));
				return FrequencySetting.GetOrCreate(setting.FreqUnit, newInterval);
			}
			return setting;
		}

		/// <summary>
		/// False for an unbounded range or one longer than the last day limit. Otherwise takes the
		/// first entry whose limit covers the range, skipping entries not valid across date
		/// rollovers when the range crosses a day boundary: with the failback limits a 20-day range
		/// passes the 1-day and 15-day entries and reaches 1M with 30 days.
		/// </summary>
		public bool TryGetMinimumValidFrequency(DateSpan dateRange, out FrequencySetting setting)
		{
			setting = null;
			if (dateRange.TimeSpan == TimeSpan.MaxValue ||
			    dateRange.TimeSpan > _frequencyToMaxPeriodMap.Last().TimePeriod)
			{
				return false;
			}

			var index = 0;
			while (
				index < _frequencyToMaxPeriodMap.Count &&
				(_frequencyToMaxPeriodMap[index].TimePeriod < dateRange.TimeSpan ||
				 !_frequencyToMaxPeriodMap[index].Frequency.IsValidAcrossDateRollovers() && dateRange.CrossesDayBoundary))
			{
				++index;
			}
			setting = AdjustIntervalToMeetPointLimit(_frequencyToMaxPeriodMap[index].Frequency, dateRange);
			return true;
		}

		/// <summary>
		/// Historical and automatic frequencies are unlimited. Otherwise keeps the last entry whose
		/// frequency period does not exceed the requested one (entry 0's period is never compared)
		/// and returns the smaller of its day limit and the point-limited range: with the failback
		/// limits a 3-minute frequency stops at 2M, giving min(60 days, 218.75 days) = 60 days.
		/// </summary>
		public TimeSpan GetMaximumPeriod([NotNull] FrequencySetting frequency)
		{
			Contract.Requires(null != frequency);
			if (FrequencyType.Historical == frequency.Type || frequency.IsAutomatic())
			{
				return TimeSpan.MaxValue;
			}

			var frequencyPeriod = frequency.FreqUnit.GetPeriod(frequency.Interval);
			var selectedIndex = 0;
			while (selectedIndex + 1 < _frequencyToMaxPeriodMap.Count &&
			       _frequencyToMaxPeriodMap[selectedIndex + 1].Frequency.GetPeriod() <= frequencyPeriod)
			{
				++selectedIndex;
			}

			var pointLimitedRange = this.GetPointLimitedRange(frequency);
			var absoluteMaxRange = _frequencyToMaxPeriodMap[selectedIndex].TimePeriod;
			return pointLimitedRange < absoluteMaxRange ? pointLimitedRange : absoluteMaxRange;
		}

		/// <summary>
		/// Returns the first auto entry whose period covers the range: a 3-day range passes the
		/// 2-day entry and yields the five-minute setting.
		/// </summary>
		public FrequencySetting ComputeIntradayAutomaticFrequency(TimeSpan dateRange)
		{
			var index = 0;
			while (index < _autoFrequencyMap.Count && _autoFrequencyMap[index].TimePeriod < dateRange)
			{
				++index;
			}

			return _autoFrequencyMap[index].Frequency;
		}

		/// <summary>
		/// Immutable pairing of a frequency with a maximum time span, used both for day limits and
		/// for the auto map.
		/// </summary>
		private class FreqPeriodPair
		{
			private readonly FrequencySetting _freqSetting;

			private readonly TimeSpan _time;

			public FrequencySetting Frequency
			{
				get { return _freqSetting; }
			}

			public TimeSpan TimePeriod
			{
				get { return _time; }
			}

			public FreqPeriodPair([NotNull] FrequencySetting freq, TimeSpan time)
			{
				Contract.Requires(null != freq);
				_freqSetting = freq;
				_time = time;
			}
		}

		/// <summary>
		/// Lazy&lt;T&gt; defaults to thread-safe one-time creation and caches a thrown exception,
		/// so a failed parse makes every later OfflineFailback access throw the same
		/// InvalidOperationException.
		/// </summary>
		private static readonly Lazy<FrequencyLimits> _offlineFailback = new Lazy<FrequencyLimits>(
			() =>
			{
				FrequencyLimits failback = null;
				if (!TryCreateFromJson(FailbackJson, out failback))
				{
					throw new InvalidOperationException(
						"Something terrible has happend to FrequencyLimit's parsing code such that it cannot parse its offline failback");
				}

				return failback;
			});
	}
}
