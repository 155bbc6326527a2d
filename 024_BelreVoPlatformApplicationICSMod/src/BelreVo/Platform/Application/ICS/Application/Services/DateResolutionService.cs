/*
 * Turns symbolic chart dates into concrete dates and DateTimes, and measures the span between two
 * dates. Public calls go to ResolveDates, which groups the input dates by resolution policy and
 * runs each group in parallel through ExecutePolicy. Relative dates become DATE_YYYYMMDD FQL
 * requests that run in one DataRequestGroup. Trading-record dates come from the primary ticker's
 * TradingRecordCache entry, and econ dates from FQL requests built from the chart's plotted
 * series. Absolute dates pass through unchanged. The async entry points put the same work on the
 * coordinator's model scheduler, and every lookup reads the engine's CurrentChart at call time.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.General.TradingRecord;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// Has no state besides its injected collaborators, so each call rebuilds its requests and
    /// reads the current chart again.
    /// </summary>
    public class DateResolutionService : IDateResolutionService
    {
        private readonly ICS_Engine _engine;
        private readonly TradingRecordCache _cache;
        private readonly ICoordinator _coordinator;
        private readonly DataFetcher _fqlFetcher;
        /// <summary>
        /// Cache lifetime passed with every date and span FqlRequest this class builds.
        /// </summary>
        private static readonly TimeSpan CacheTime = TimeSpan.FromMinutes(5);

        /// <summary>
        /// True when there is no current chart or the chart ends at Latest. Only then are relative
        /// dates rebased to now before they are sent to FQL.
        /// </summary>
        private bool NeedToAdjustDates
        {
            get
            {
                var needToRebase = true;

                if (_engine.CurrentChart != null)
                {
                    needToRebase = _engine.CurrentChart.EndDate.DateEnum == ContextRelativeDateEnum.Latest;
                }
                return needToRebase;
            }
        }

        /// <summary>
        /// With no current chart, the DUMMY ticker is used. Only the LOCAL
        /// calendar queries against the primary ticker; every other calendar uses the DUMMY ticker.
        /// </summary>
        private string EffectiveTicker
        {
            get
            {
                return _engine.CurrentChart?.Calendar == "LOCAL" ? _engine.CurrentChart.PrimaryTicker : "DUMMY";
            }
        }

        /// <summary>
        /// Builds a single-date FQL request. It uses the rebased date when rebasing applies and
        /// succeeds, and the date as given otherwise.
        /// </summary>
        private FqlRequest GetRelativeDateRequest(ContextRelativeDate relativeDate)
        {
            ContextRelativeDate rebaseDate;
            if (NeedToAdjustDates && DateParsingUtilities.TryRebaseRelativeDateToNow(relativeDate, out rebaseDate))
            {
                return new FqlRequest(EffectiveTicker, $"DATE_YYYYMMDD({rebaseDate.GetFqlCompliantString()})", CacheTime);
            }
            return new FqlRequest(EffectiveTicker, $"DATE_YYYYMMDD({relativeDate.GetFqlCompliantString()})", CacheTime);
        }

        /// <summary>
        /// Builds an FQL request whose result is the size of the fetched date range from start to
        /// end. The span resolution reads this as a day count.
        /// </summary>
        private FqlRequest CreateDateSpanRequest(ContextRelativeDate startDate, ContextRelativeDate endDate)
        {
            // Absolute dates go through ResolveDates without a forced update; other dates are kept
            // symbolic so FQL resolves them inside the range expression.
            Func<ContextRelativeDate, ContextRelativeDate> resolveIfUnified = date =>
                date.DateType == DateType.Absolute 
                    ? ResolveDates(new[] { date }, false)[date]
                    : date;

            startDate = resolveIfUnified(startDate);
            endDate = resolveIfUnified(endDate);

            ContextRelativeDate rebasedStartDate;
            ContextRelativeDate rebasedEndDate;
            
            // The rebased pair is used only if both dates can be rebased; if either fails, both
            // original dates are sent.
            if (NeedToAdjustDates && DateParsingUtilities.TryRebaseRelativeDateToNow(endDate, out rebasedEndDate)
                                  && DateParsingUtilities.TryRebaseRelativeDateToNow(startDate, out rebasedStartDate))
            {
                return new FqlRequest(EffectiveTicker, $"SIZE(FETCH_DATE({rebasedStartDate.GetFqlCompliantString()}, {rebasedEndDate.GetFqlCompliantString()}))",
                    CacheTime);
            }

            return new FqlRequest(EffectiveTicker, $"SIZE(FETCH_DATE({startDate.GetFqlCompliantString()}, {endDate.GetFqlCompliantString()}))", CacheTime);
        }

        /// <summary>
        /// Engine, cache and coordinator are checked with exceptions, while the fetcher is checked
        /// only through a code contract.
        /// </summary>
        public DateResolutionService(ICS_Engine engine, TradingRecordCache cache, ICoordinator coordinator, DataFetcher fetcher)
        {
            if (engine == null) throw new ArgumentNullException("engine");
            if (cache == null) throw new ArgumentNullException("cache");
            if (coordinator == null) throw new ArgumentNullException("coordinator");
            Contract.Requires(null != fetcher);

            _engine = engine;
            _cache = cache;
            _coordinator = coordinator;
            _fqlFetcher = fetcher;
        }

        /// <summary>
        /// Replaces first and last trading-record dates with real dates, keeping each input's time
        /// portion. Any other DateEnum throws InvalidOperationException.
        /// </summary>
        private IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveContextualDates(IEnumerable<ContextRelativeDate> contextualDates)
        {
            var chart = _engine.CurrentChart;
            var primary = chart?.PrimaryTicker;

            var resultDictionary = new Dictionary<ContextRelativeDate, ContextRelativeDate>();

            String dateOfFirstRecord, dateOfLastRecord;

            // With no primary ticker there is no trading record to read. The two bounds are then
            // resolved as relative dates, using the chart-start and latest markers.
            if (string.IsNullOrEmpty(primary))
            {
                var firstDateDatum = new ContextRelativeDate(ContextRelativeDateEnum.ChartStartDate);
                var lastDateDatum = new ContextRelativeDate(ContextRelativeDateEnum.Latest);

                var resolutions = ResolveRelativeDates(new List<ContextRelativeDate>{firstDateDatum, lastDateDatum}, false);
                dateOfFirstRecord = resolutions[firstDateDatum].GetFqlCompliantString();
                dateOfLastRecord = resolutions[lastDateDatum].GetFqlCompliantString();
            }
            else
            {
                // With a primary ticker, both bounds come from its cached trading record, so no
                // FQL request is made here.
                var tradingRecord = _cache.GetTradingRecord(primary);
                dateOfFirstRecord = tradingRecord.DateOfFirstRecord;
                dateOfLastRecord = tradingRecord.DateOfLastRecord;
            }

            
            foreach (var dateDatum in contextualDates)
            {
                switch (dateDatum.DateEnum)
                {
                    case ContextRelativeDateEnum.FirstTradingRecord:
                        resultDictionary[dateDatum] = new ContextRelativeDate(dateOfFirstRecord, dateDatum.GetTimePortion());
                        break;
                    case ContextRelativeDateEnum.LastTradingRecord:
                        resultDictionary[dateDatum] = new ContextRelativeDate(dateOfLastRecord, dateDatum.GetTimePortion());
                        break;
                    default:
                        throw new InvalidOperationException();
                }
            }
            return resultDictionary;
        }

        /// <summary>
        /// Finds the earliest first date and the latest last date across all plot-enumerable series
        /// that have a mnemonic. It sends one first-date and one last-date request per series, all
        /// in one cached request group. The method reads chart.GetAllSeries() with no null check on
        /// the chart.
        /// </summary>
        private IDictionary<ContextRelativeDateEnum, String> DetermineEconDates()
        {
            var chart = _engine.CurrentChart;
            var allSeries = chart.GetAllSeries();
            var selectedSeries = from series in allSeries where series.IsPlotEnumerable select series;
            
            var request = new DataRequestGroup { CanUseCache = true };
            
            var firstEconDateRequests = new List<FqlRequest>();
            var lastEconDateRequests = new List<FqlRequest>();

            foreach (var seriesDatum in selectedSeries)
            {
                if (!string.IsNullOrEmpty(seriesDatum.Mnemonic))
                {
                    var frequency = seriesDatum.Frequency;
                    // A series that follows the chart frequency takes the chart's setting; if that
                    // is Automatic, the engine state picks the frequency.
                    if (frequency == FrequencySetting.ChartFrequency)
                        frequency = chart.Frequency;

                    if (frequency == FrequencySetting.Automatic)
                    {
                        frequency = _engine.State.GetAutomaticFrequency();
                    }
                    string econMnemonic = GetEconMnemonic(seriesDatum.Mnemonic);

                    // The FQL template is filled with the extracted mnemonic and the frequency Id
                    // with every 'S', 'F' and 'C' removed.
                    var firstEconDatum = new FqlRequest(null, 
                        string.Format(ContextRelativeDateEnum.EconFirstDate.GetFQLExpression(), econMnemonic, frequency.Id.Replace("S", "").Replace("F", "").Replace("C", "")));

                    var lastEconDatum = new FqlRequest(null,
                        string.Format(ContextRelativeDateEnum.EconLastDate.GetFQLExpression(), econMnemonic, frequency.Id.Replace("S", "").Replace("F", "").Replace("C", "")));
                    
                    firstEconDateRequests.Add(firstEconDatum);
                    lastEconDateRequests.Add(lastEconDatum);

                    request.AddRequest(firstEconDatum);
                    request.AddRequest(lastEconDatum);
                }
            }

            // A single fetch runs every first and last request built above together.
            _fqlFetcher.Execute(request);
            
            var firstDateStr = string.Empty;
            foreach (var requestDatum in firstEconDateRequests)
            {
                var tempFirstDateStr = NaConvert.Convert<string>(request.GetResult(requestDatum)[0]);
                // Compares strings with string.Compare, so this only picks the earliest date if
                // the results sort as dates. The empty start value lets the first result win.
                if (firstDateStr == string.Empty || string.Compare(tempFirstDateStr, firstDateStr) < 0)
                {
                    firstDateStr = tempFirstDateStr;
                }
            }

            var lastDateStr = string.Empty;
            foreach (var requestDatum in lastEconDateRequests)
            {
                
                var tempLastDateStr = NaConvert.Convert<string>(request.GetResult(requestDatum)[0]);
                // Same scan as above, but it keeps the greatest string to find the latest econ end
                // date.
                if (lastDateStr == string.Empty || string.Compare(tempLastDateStr, lastDateStr) > 0)
                {
                    lastDateStr = tempLastDateStr;
                }
            }

            return new Dictionary<ContextRelativeDateEnum, string>
            {
                { ContextRelativeDateEnum.EconFirstDate, firstDateStr }, 
                { ContextRelativeDateEnum.EconLastDate, lastDateStr }
            };
        }

        /// <summary>
        /// Matches one word-character run containing EURO_STAT or FDS_ECON, such as a function name
        /// inside a formula.
        /// </summary>
        private static readonly string FormulaPrefixRegEx = @"\w*(EURO_STAT|FDS_ECON)\w*"; 

        /// <summary>
        /// Takes the mnemonic argument that follows the econ prefix in a formula, or returns the
        /// whole formula when there is no prefix. Reading starts one character past the first
        /// match, skipping the delimiter right after the prefix, and stops at ']', ',' or ')'. For
        /// example, "FDS_ECON(ABC, 1)" matches "FDS_ECON" at index 0 with length 8, so reading
        /// starts at index 9 and collects "ABC" until the comma.
        /// </summary>
        private string GetEconMnemonic(string econFormula)
        {
            string econMnemonic = string.Empty;
            MatchCollection matchCollection = Regex.Matches(econFormula, FormulaPrefixRegEx);
            if (matchCollection.Count > 0)
            {
                int match = matchCollection[0].Index + matchCollection[0].Value.Length + 1;
                for (int index = match; index < econFormula.Length; index++)
                {
                    if (econFormula[index] == ']' || econFormula[index] == ',' || econFormula[index] == ')')
                    {
                        break;
                    }
                    econMnemonic += econFormula[index];
                }
                econMnemonic = econMnemonic.Trim();
            }
            else
            {
                econMnemonic = econFormula;
            }
            return econMnemonic;
        }

        /// <summary>
        /// Runs the whole econ fetch on every call and returns only the requested bound. Any enum
        /// other than EconFirstDate or EconLastDate fails the dictionary lookup.
        /// </summary>
        public string GetResolvedEconDate(ContextRelativeDateEnum dateEnum)
        {
            return DetermineEconDates()[dateEnum];
        }

        /// <summary>
        /// Fetches both econ bounds once, then maps each input date to its bound, keeping the
        /// input's time portion.
        /// </summary>
        private IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveEconDates(IEnumerable<ContextRelativeDate> contextualDates)
        {
            var econDates = DetermineEconDates();
            var resultDictionary = new Dictionary<ContextRelativeDate, ContextRelativeDate>();

            foreach (var dateDatum in contextualDates)
            {
                resultDictionary[dateDatum] = new ContextRelativeDate(econDates[dateDatum.DateEnum], dateDatum.GetTimePortion());
            }
            return resultDictionary;
        }

        /// <summary>
        /// Sends every relative date as its own request in one group, fetched together. When a
        /// caller passes a group, its CanUseCache flag is overwritten, and other requests already
        /// in it run in the same Execute. The result dictionary uses Add, so equal input dates must
        /// already be removed; ResolveDates does this with a HashSet per policy.
        /// </summary>
        private IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveRelativeDates(IEnumerable<ContextRelativeDate> relativeDates, bool forceUpdate, DataRequestGroup reqGroup = null)
        {
            var requestGroup = reqGroup ?? new DataRequestGroup();
            requestGroup.CanUseCache = !forceUpdate;
            var requests = new List<KeyValuePair<ContextRelativeDate, FqlRequest>>();

            foreach (var relativeDate in relativeDates)
            {
                var request = GetRelativeDateRequest(relativeDate);
                //The key/value pair protects us against accidentally trying to put the request in the dictionary twice when there are multiple equivilant ContextRelativeDates
                requests.Add(new KeyValuePair<ContextRelativeDate, FqlRequest>(relativeDate, request));
                requestGroup.AddRequest(request);
            }
            _fqlFetcher.Execute(requestGroup);
            var resultDictionary = new Dictionary<ContextRelativeDate, ContextRelativeDate>();
            foreach (var kvp in requests)
            {
                // Takes the first result value as a string and wraps it as a new date with the
                // original time portion.
                string response = NaConvert.Convert<string>(requestGroup.GetResult(kvp.Value)[0]);
                resultDictionary.Add(kvp.Key, new ContextRelativeDate(response, kvp.Key.GetTimePortion()));
            }

            return resultDictionary;
        }

        /// <summary>
        /// Absolute dates are already resolved, so each maps to itself.
        /// </summary>
        private static IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveAbsoluteDates(IEnumerable<ContextRelativeDate> absoluteDates)
        {
            return absoluteDates.ToDictionary(k => k, v => v);
        }

        private IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveChartStartDate(IEnumerable<ContextRelativeDate> chartStartDates)
        {
            return ResolveChartDate(chartStartDates, ChartDate.Start);
        }

        private IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveChartEndDate(IEnumerable<ContextRelativeDate> chartEndDates)
        {
            return ResolveChartDate(chartEndDates, ChartDate.End);
        }

        /// <summary>
        /// Resolves the chart's own start or end date once, then maps every input date to that same
        /// result. With no current chart, it falls back to the chart-start marker or Latest. The
        /// chart date is resolved through its own policy with forceUpdate set to true.
        /// </summary>
        private IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveChartDate(IEnumerable<ContextRelativeDate> chartStartDates, ChartDate date)
        {
            ContextRelativeDate chartDate;
            var chart = _engine.CurrentChart;
            if (date == ChartDate.End)
            {
                chartDate = chart != null ? chart.EndDate : new ContextRelativeDate(ContextRelativeDateEnum.Latest);
            }
            else if (date == ChartDate.Start)
            {
                chartDate = chart != null ? chart.StartDate : new ContextRelativeDate(ContextRelativeDateEnum.ChartStartDate);
            }
            else
            {
                throw new ArgumentOutOfRangeException("date");
            }
            var resolutionPolicy = GetResolutionPolicy(chartDate);
            var chartStartDateResult = ExecutePolicy(resolutionPolicy, new List<ContextRelativeDate> { chartDate }, true);
            return chartStartDates.ToDictionary(k => k, v => chartStartDateResult[chartDate]);
        }

        /// <summary>
        /// Checks in order: date type first, then specific DateEnum values. A date matching none of
        /// the checks throws ArgumentException.
        /// </summary>
        private static ResolutionPolicy GetResolutionPolicy(ContextRelativeDate date)
        {
            if (date.DateType == DateType.Absolute)
            {
                return ResolutionPolicy.Absolute;
            }
            if (date.DateType == DateType.Relative || date.DateType == DateType.Relative)
            {
                return ResolutionPolicy.Relative;
            }
            if (date.DateEnum == ContextRelativeDateEnum.ChartStartDate
                || date.DateEnum == ContextRelativeDateEnum.ChartEndDate)
            {
                return ResolutionPolicy.TradingRecord;
            }
            if (date.DateEnum == ContextRelativeDateEnum.EconFirstDate
                || date.DateEnum == ContextRelativeDateEnum.EconLastDate)
            {
                return ResolutionPolicy.EconFirstLastDate;
            }
            if (date.DateEnum == ContextRelativeDateEnum.ChartStartDate)
            {
                return ResolutionPolicy.ChartStartDate;
            }
            if (date.DateEnum == ContextRelativeDateEnum.ChartEndDate)
            {
                return ResolutionPolicy.ChartEndDate;
            }
            throw new ArgumentException("date");
        }

        private enum ResolutionPolicy
        {
            Absolute,
            Relative,
            TradingRecord,
            ChartStartDate,
            ChartEndDate,
            EconFirstLastDate
        }

        private enum ChartDate
        {
            Start,
            End
        }

        /// <summary>
        /// Sends each policy to its resolver. Only the relative resolver uses forceUpdate and the
        /// shared request group.
        /// </summary>
        private IDictionary<ContextRelativeDate, ContextRelativeDate> ExecutePolicy(ResolutionPolicy policy, IEnumerable<ContextRelativeDate> dates, bool forceUpdate = true, DataRequestGroup reqGroup = null)
        {
            switch (policy)
            {
                case ResolutionPolicy.Relative:
                    return ResolveRelativeDates(dates, forceUpdate, reqGroup);
                case ResolutionPolicy.Absolute:
                    return ResolveAbsoluteDates(dates);
                case ResolutionPolicy.TradingRecord:
                    return ResolveContextualDates(dates);
                case ResolutionPolicy.EconFirstLastDate:
                    return ResolveEconDates(dates);
                case ResolutionPolicy.ChartStartDate:
                    return ResolveChartStartDate(dates);
                case ResolutionPolicy.ChartEndDate:
                    return ResolveChartEndDate(dates);
                default:
                    throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Runs on the model scheduler and forces a fresh fetch by skipping the cache.
        /// </summary>
        public Task<ContextRelativeDate> ResolveDateAsync(ContextRelativeDate contextRelativeDate)
        {
            return _coordinator.ScheduleOnModel(() => ResolveDates(new[] { contextRelativeDate }, true)[contextRelativeDate]);
        }

        private IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveDates(IEnumerable<ContextRelativeDate> contextRelativeDates, bool forceUpdate)
        {
            return ResolveDates(contextRelativeDates, forceUpdate, null);
        }

        /// <summary>
        /// Groups the input into one HashSet per policy, so equal dates are resolved once. The
        /// groups then run with Parallel.ForEach. Results are collected in a ConcurrentDictionary,
        /// and TryAdd keeps the first value stored for a key.
        /// </summary>
        public IDictionary<ContextRelativeDate, ContextRelativeDate> ResolveDates(IEnumerable<ContextRelativeDate> contextRelativeDates, bool forceUpdate, DataRequestGroup reqGroup)
        {
            var resolutionPoliciesToDates = new Dictionary<ResolutionPolicy, HashSet<ContextRelativeDate>>();
            foreach (var dateDatum in contextRelativeDates)
            {
                var resolutionPolicy = GetResolutionPolicy(dateDatum);
                HashSet<ContextRelativeDate> datesForPolicy;
                if (!resolutionPoliciesToDates.TryGetValue(resolutionPolicy, out datesForPolicy))
                {
                    datesForPolicy = new HashSet<ContextRelativeDate>();
                    resolutionPoliciesToDates[resolutionPolicy] = datesForPolicy;
                }
                datesForPolicy.Add(dateDatum);
            }

            var resultDictionary = new ConcurrentDictionary<ContextRelativeDate, ContextRelativeDate>();

            // The same reqGroup is passed to every parallel branch, but only the relative policy
            // uses it.
            Parallel.ForEach(resolutionPoliciesToDates, pair =>
            {
                foreach (var resolutionPolicyToResult in ExecutePolicy(pair.Key, pair.Value, forceUpdate, reqGroup))
                {
                    resultDictionary.TryAdd(resolutionPolicyToResult.Key, resolutionPolicyToResult.Value);
                }
            });

            return resultDictionary;
        }

        public Task<DateTime> ResolveToAbsoluteDateTimeAsync(ContextRelativeDate toResolve)
        {
            return _coordinator.ScheduleOnModel(() => ResolveToAbsoluteDateTimes(new[] {toResolve})[toResolve]);
        }

        public DateTime ResolveToAbsoluteDateTime(ContextRelativeDate toResolve)
        {
            return ResolveToAbsoluteDateTimes(new[] { toResolve })[toResolve];
        }

        /// <summary>
        /// Resolves without a forced update and without a caller-supplied request group.
        /// </summary>
        private IDictionary<ContextRelativeDate, DateTime> ResolveToAbsoluteDateTimes(IList<ContextRelativeDate> toResolve)
        {
            return ResolveToAbsoluteDateTimes(toResolve, null);
        }

        /// <summary>
        /// Resolves the date and Latest in a single batch, so both come from the same fetch, and
        /// compares the resulting DateTimes.
        /// </summary>
        public bool IsDateLaterThanOrEqualToLatest(ContextRelativeDate date)
        {
            var latestDate = new ContextRelativeDate(ContextRelativeDateEnum.Latest);
            var resolved = ResolveToAbsoluteDateTimes(new List<ContextRelativeDate>() { date, latestDate });
            var resolvedDate = resolved[date];
            var latestResolvedDate = resolved[latestDate];
            return resolvedDate >= latestResolvedDate;
        }

        /// <summary>
        /// Resolves the dates without a forced update, then parses each as yyyyMMdd and adds the
        /// date's own time of day when it has one.
        /// </summary>
        public IDictionary<ContextRelativeDate, DateTime> ResolveToAbsoluteDateTimes(IList<ContextRelativeDate> toResolve, DataRequestGroup requestGroup)
        {
            var resolved = ResolveDates(toResolve, false, requestGroup);

            var resultDictionary = new Dictionary<ContextRelativeDate, DateTime>();

            foreach (var dateDatum in toResolve)
            {
                DateTime resultAsDateTime;
                // Invariant culture with an exact pattern, so a response such as NA or any
                // non-yyyyMMdd text fails to parse.
                if (!DateTime.TryParseExact(resolved[dateDatum].GetFqlCompliantString(),
                    "yyyyMMdd",
                    CultureInfo.InvariantCulture,
                    DateTimeStyles.None,
                    out resultAsDateTime))
                {
                    // A failed parse falls back to the current local time, marked Unspecified. Any
                    // stored time of day is then added on top of that clock time, not on top of
                    // midnight.
                    resultAsDateTime = DateTime.Now;
                    resultAsDateTime = DateTime.SpecifyKind(resultAsDateTime, DateTimeKind.Unspecified);
                }

                TimeSpan time;
                if (dateDatum.TryGetTime(out time))
                {
                    resultAsDateTime = resultAsDateTime.Add(time);
                }
                resultDictionary[dateDatum] = resultAsDateTime;
            }

            return resultDictionary;
        }

        /// <summary>
        /// Puts the span request in the same group that ResolveToAbsoluteDateTimes fills, so
        /// relative dates and the day count can come from one fetch.
        /// </summary>
        private ResolvedPeriodInfo ResolvePeriodInfo(ContextRelativeDate start, ContextRelativeDate end)
        {
            var request = CreateDateSpanRequest(start, end);
            var reqGroup = new DataRequestGroup();
            reqGroup.AddRequest(request);

            var resolved = ResolveToAbsoluteDateTimes(new[] { start, end }, reqGroup);
            // If no relative date caused the group to run, such as when both dates are absolute,
            // the span request has no response yet and is fetched here.
            if (reqGroup.FqlGroup.Requests[request].Response == null)
                _fqlFetcher.Execute(reqGroup);

            var dayCount = NaConvert.Convert<int>(reqGroup.GetResult(request)[0]);

            DateSpan resultDateSpan;
            // An NA day count gives DateSpan.Max. Otherwise the count becomes whole days; for
            // example, 5 gives five days and true for the second argument, since 5 > 1.
            if (dayCount == NA.Val)
            {
                resultDateSpan = DateSpan.Max;
            }
            else
            {
                resultDateSpan = new DateSpan(TimeSpan.FromDays(dayCount), dayCount > 1);
            }

            var startResolved = resolved[start];
            var endResolved = resolved[end];

            return new ResolvedPeriodInfo(startResolved, endResolved, resultDateSpan);
        }

        /// <summary>
        /// Adjusts both resolved ends for the given time zone; each end's IsFixedTime flag is
        /// passed on to the adjustment. The day span is kept as it was computed.
        /// </summary>
        public ResolvedPeriodInfo ResolvePeriodInfo(ContextRelativeDate start, ContextRelativeDate end, TimeZoneInfo timezone)
        {
            var resolved = ResolvePeriodInfo(start, end);
            var adjustedStart = resolved.AbsoluteStartDateTime.AdjustDateTimeForTimeZone(timezone, start.IsFixedTime);
            var adjustedEnd = resolved.AbsoluteEndDateTime.AdjustDateTimeForTimeZone(timezone, end.IsFixedTime);

            return new ResolvedPeriodInfo(adjustedStart, adjustedEnd, resolved.DateRange);
        }

        /// <summary>
        /// Returns only the span from the period resolution; the resolved start and end are
        /// discarded.
        /// </summary>
        public DateSpan ResolveTimeBetweenDates(ContextRelativeDate start, ContextRelativeDate end)
        {
            var resolved = ResolvePeriodInfo(start, end);
            return resolved.DateRange;
        }

        /// <summary>
        /// Same span calculation, scheduled on the model through the coordinator.
        /// </summary>
        public Task<DateSpan> ResolveTimeBetweenDatesAsync(ContextRelativeDate start, ContextRelativeDate end)
        {
            return _coordinator.ScheduleOnModel(() => ResolveTimeBetweenDates(start, end));
        }
    }
}
