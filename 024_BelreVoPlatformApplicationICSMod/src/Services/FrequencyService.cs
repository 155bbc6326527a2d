using System;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// A single shared instance; the limits are read from the resource manager on each use rather
    /// than cached.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(IFrequencyService))]
    public class FrequencyService : IFrequencyService
    {
        private readonly IServiceProvider _services;

        /// <summary>
        /// The limit used to determine an automatic intraday frequency based on the date range. If the date range
        /// exceeds this limit, then the automatic frequency will use an end of day frequency.
        /// This has been set by the Product Team.
        /// </summary>
        private const int AutoIntradayCutoffDayCount = 20;

        [ImportingConstructor]
        public FrequencyService([ModelServices] IServiceProvider services)
        {
            Contract.Requires(services != null);
            _services = services;
        }

        private FrequencyLimits FrequencyLimits
        {
            // Each access asks the service provider again and throws if no IStaticResourceManager
            // is registered.
            get { return _services.GetServiceOrThrow<IStaticResourceManager>().GetIntradayLimits(); }
        }

        /// <see cref="IFrequencyService.TryGetMinimumValidFrequency" />
        public bool TryGetMinimumValidFrequency(DateSpan dateRange, out FrequencySetting setting)
        {
            // The out value stays null whenever the method returns false.
            setting = null;

            // TimeSpan.MaxValue marks a whole-of-record range, which has no minimum valid
            // frequency.
            if (dateRange.TimeSpan == TimeSpan.MaxValue) // Whole of Record.
                return false;

            return FrequencyLimits.TryGetMinimumValidFrequency(dateRange, out setting);
        }

        /// <see cref="IFrequencyService.IsFrequencyValid" />
        public bool IsFrequencyValid(FrequencySetting frequency, DateSpan dateRange, ChartBehavior chartBehavior)
        {
            // The range is wrapped in a Lazy so both overloads share one rule set; the lazy form
            // only computes the range when a rule needs it.
            return IsFrequencyValid(frequency, new Lazy<DateSpan>(() => dateRange), chartBehavior);
        }

        /// <see cref="IFrequencyService.IsFrequencyValid" />
        public bool IsFrequencyValid(FrequencySetting frequency, Lazy<DateSpan> dateRange, ChartBehavior chartBehavior)
        {
            Contract.Requires(frequency != null);
            Contract.Requires(dateRange != null);
            Contract.Requires(chartBehavior != null);

            // Fundamentals do not support intraday freqs or automatic.
            if (chartBehavior.SupportedFrequencyType == FrequencyType.Historical)
                return !frequency.IsIntraday();

            // Automatic is valid only for ranges longer than 20 days; AutomaticIntraday is valid
            // only up to exactly 20 days. For example, 20 days accepts AutomaticIntraday and 21
            // days accepts Automatic.
            if (frequency == FrequencySetting.Automatic)
                return dateRange.Value.TimeSpan > TimeSpan.FromDays(AutoIntradayCutoffDayCount);

            if (frequency == FrequencySetting.AutomaticIntraday)
                return dateRange.Value.TimeSpan <= TimeSpan.FromDays(AutoIntradayCutoffDayCount);

            // Intraday frequencies that cannot span date rollovers fail on any range crossing a
            // day; the others are limited by their maximum period.
            if (frequency.Type == FrequencyType.Historical)
                return true;

            // Can't do multi-day periods on an intraday freqs and keep the whole period as act vs interpolated.
            if (!frequency.IsValidAcrossDateRollovers() && dateRange.Value.CrossesDayBoundary)
                return false;

            // Some freqs can support more date but a tad bit slower. 
            // Intraday runs of less than a day do not fall on a date rollover (well, maybe 1D
            // if the days are ref as dates).
            return GetMaximumPeriod(frequency) >= dateRange.Value.TimeSpan;
        }

        /// <see cref="IFrequencyService.IsFrequencyValidAsync" />
        public Task<bool> IsFrequencyValidAsync(FrequencySetting frequency, DateSpan dateRange,
                                                ChartBehavior chartBehavior)
        {
            Contract.Requires(frequency != null);
            Contract.Requires(dateRange != null);
            Contract.Requires(chartBehavior != null);

            // These calls run on the model through the coordinator, so the returned task finishes
            // on that schedule.
            return _services.GetServiceOrThrow<ICoordinator>()
                            .ScheduleOnModel(() => IsFrequencyValid(frequency, dateRange, chartBehavior));
        }

        /// <see cref="IFrequencyService.GetValidStartDateAsync" />
        public Task<ContextRelativeDate> GetValidStartDateAsync(FrequencySetting frequency,
                                                                ContextRelativeDate endDateTime)
        {
            Contract.Requires(frequency != null);
            Contract.Requires(endDateTime != null);

            return _services.GetServiceOrThrow<ICoordinator>()
                            .ScheduleOnModel(() => GetValidStartDate(frequency, endDateTime));
        }

        /// <see cref="IFrequencyService.GetCorrectedFrequencyAsync" />
        public Task<FrequencySetting> GetCorrectedFrequencyAsync(FrequencySetting toCorrect,
                                                                 DateSpan dateRange, FrequencySetting failbackFreq,
                                                                 ChartBehavior chartBehavior)
        {
            Contract.Requires(toCorrect != null);
            Contract.Requires(dateRange != null);
            Contract.Requires(failbackFreq != null);
            Contract.Requires(chartBehavior != null);

            return _services.GetServiceOrThrow<ICoordinator>()
                            .ScheduleOnModel(() => GetCorrectedFrequency(toCorrect, dateRange, failbackFreq,
                                                                         chartBehavior));
        }

        /// <see cref="IFrequencyService.GetCorrectedFrequency" />
        public FrequencySetting GetCorrectedFrequency(FrequencySetting toCorrect, DateSpan dateRange,
                                                      FrequencySetting failbackFreq, ChartBehavior chartBehavior)
        {
            // A null failback frequency is not allowed, even when the frequency to correct is
            // already valid.
            Contract.Requires(toCorrect != null);
            Contract.Requires(dateRange != null);
            Contract.Requires(failbackFreq != null);
            Contract.Requires(chartBehavior != null);

            return GetCorrectedFrequency(toCorrect, new Lazy<DateSpan>(() => dateRange), failbackFreq, chartBehavior);
        }

        /// <see cref="IFrequencyService.GetCorrectedFrequency" />
        public FrequencySetting GetCorrectedFrequency(FrequencySetting toCorrect, Lazy<DateSpan> dateRange,
                                                      FrequencySetting failbackFreq, ChartBehavior chartBehavior)
        {
            Contract.Requires(toCorrect != null);
            Contract.Requires(dateRange != null);
            Contract.Requires(failbackFreq != null);
            Contract.Requires(chartBehavior != null);

            // Intraday charts toggle the automatic frequency type.
            if (toCorrect.IsAutomatic() && chartBehavior.SupportedFrequencyType == FrequencyType.Intraday)
                return toCorrect.ToggleAutoType();

            // Need to revert back to a previous (failback) frequency.
            if (failbackFreq.IsAutomatic())
            {
                // Handle fundamental charts.
                if (chartBehavior.SupportedFrequencyType == FrequencyType.Historical ||
                    dateRange.Value.TimeSpan > TimeSpan.FromDays(AutoIntradayCutoffDayCount))
                {
                    // Automatic failback resolves to end of day when the chart only supports end
                    // of day, or when the range is over the 20-day cutoff; otherwise it resolves
                    // to the intraday automatic frequency.
                    return FrequencySetting.Automatic;
                }

                return FrequencySetting.AutomaticIntraday;
            }

            // A non-automatic failback is returned unchanged, without checking it against the
            // range.
            return failbackFreq;
        }

        /// <see cref="IFrequencyService.GetValidStartDate(FrequencySetting,ContextRelativeDate)" />
        public ContextRelativeDate GetValidStartDate(FrequencySetting frequency,
                                                     ContextRelativeDate endDateTime)
        {
            Contract.Requires(frequency != null);

            // End of day charts can specify absolute and relative dates, and even just the end date.
            if (!frequency.IsIntraday())
            {
                // End of day ranges start one year before the end date. This is built as a
                // relative expression on the end date's FQL string.
                return new ContextRelativeDate(endDateTime.GetFqlCompliantString() + " - 1Y");
            }

            // Intraday only crosses dates if it is set. Blank dates mean use the actual same date.
            if (!frequency.IsValidAcrossDateRollovers())
            {
                // A fixed end time is turned into a new date from its FQL string; a relative end
                // date is returned as it is.
                return endDateTime.IsFixedTime
                           ? new ContextRelativeDate(endDateTime.GetFqlCompliantString())
                           : endDateTime;
            }

            // Max the range - leaving a day for fetching purposes. We work with day-long dates only here. Anything
            // shorter than that will just be converted anyway.
            var maximum = GetMaximumPeriod(frequency);
            // One day is kept back for fetching. For example, a 5-day maximum gives a start 4 days
            // before the end date.
            var oneday = TimeSpan.FromDays(1);
            var timeSpan = maximum - oneday;

            // A maximum of exactly one day leaves no room, so the start is the same as the end
            // date. Only whole days are used later, so a remainder under one day is dropped.
            if (timeSpan == TimeSpan.Zero) // Nothing in the 'end date limit' (i.e. "1S")
            {
                return endDateTime;
            }

            // Force a time into the start date so we force our "1D - 1Y" until we convert it to the
            // absolute times anyways below.
            var startDateTime = new ContextRelativeDate(
                $"{endDateTime.GetFqlCompliantString()} - {timeSpan.Days}D");

            // Compute the absolute time it would be now - need to fix it in time before the endtime or
            // we fight the preview date ranges which work with relative end dates.
            return new ContextRelativeDate(
                _services.GetServiceOrThrow<IDateResolutionService>().ResolveToAbsoluteDateTime(startDateTime));
        }

        public TimeSpan GetMaximumPeriod(FrequencySetting frequency)
        {
            Contract.Requires(frequency != null);

            // End of day and automatic frequencies have no period limit, shown as
            // TimeSpan.MaxValue.
            if (FrequencyType.Historical == frequency.Type || frequency.IsAutomatic())
                return TimeSpan.MaxValue;

            return FrequencyLimits.GetMaximumPeriod(frequency);
        }

        /// <see cref="IFrequencyService.ResolveAutomaticFrequency" />
        public FrequencySetting ResolveAutomaticFrequency(FrequencySetting toResolve,
                                                          Lazy<DateSpan> currentDateRange,
                                                          FrequencySetting currentAutoFreq)
        {
            Contract.Requires(toResolve != null);
            Contract.Requires(currentDateRange != null);
            Contract.Requires(currentAutoFreq != null);
            // Automatic uses the frequency already chosen; the intraday automatic frequency is
            // recomputed from the current range.
            Contract.Requires(toResolve.IsAutomatic());

            return (toResolve == FrequencySetting.Automatic)
                       ? currentAutoFreq
                       : FrequencyLimits.ComputeIntradayAutomaticFrequency(currentDateRange.Value.TimeSpan);
        }

        /// <see cref="IFrequencyService.ComputeIntradayAutomaticFrequency" />
        public FrequencySetting ComputeIntradayAutomaticFrequency(DateSpan dateSpan)
        {
            return FrequencyLimits.ComputeIntradayAutomaticFrequency(dateSpan.TimeSpan);
        }

        /// <see cref="IFrequencyService.ResolveEndOfDayAutoFrequencyFromDates" />
        public FrequencySetting ResolveEndOfDayAutoFrequencyFromDates(ContextRelativeDate startDate,
                                                                      ContextRelativeDate endDate)
        {
            // Three steps are tried in order: a direct mapping from the two date strings, then a
            // blank result if either string is empty, then a mapping from the resolved span.
            FrequencySetting resolvedFrequency = null;

            // Most common relative case (2Y - NOW)
            if (
                Util.TryComputeFrequencyFromDates(startDate.GetFqlCompliantString(), endDate.GetFqlCompliantString(),
                                                  out resolvedFrequency))
            {
                return resolvedFrequency;
            }

            // Null condition aka it got blanked out somehow.
            if (startDate.GetFqlCompliantString() == string.Empty ||
                endDate.GetFqlCompliantString() == string.Empty)
            {
                return FrequencySetting.Blank;
            }

            // One of the dates is a relative date (e.g. end = NOW).
            // If we have a ststic end date with a relative start date, then we should
            // compute it in relation to the end date if its in the past.
            var tz = _services.GetServiceOrThrow<IHostSettingsService>().TimeZone;
            var period = _services.GetServiceOrThrow<IDateResolutionService>().ResolvePeriodInfo(startDate, endDate, tz);
            // The span is taken as an absolute value, so start and end dates given in reverse
            // order give the same frequency.
            var delta = (period.AbsoluteStartDateTime <= period.AbsoluteEndDateTime)
                            ? period.AbsoluteEndDateTime - period.AbsoluteStartDateTime
                            : period.AbsoluteStartDateTime - period.AbsoluteEndDateTime;

            return Util.ComputeEndOfDayAutoFrequencyFromSpan(delta);
        }

        private static DateTime ResolveIntradayDateTime(IntradayDateTime intraDate)
        {
            // Beginning of today is taken as eight hours before the current UTC time, not as a
            // calendar midnight.
            if (intraDate.Equals(IntradayDateTime.BeginningOfToday))
                return DateTime.UtcNow - TimeSpan.FromHours(8);
            if (intraDate.Equals(IntradayDateTime.Now))
                return DateTime.UtcNow;

            return intraDate.TimeSalesDateTime.GetDateTime();
        }
    }
}
