/*
 * Turns two context-relative dates, a frequency setting and a time zone into an immutable intraday
 * request: absolute start and end times plus an intraday frequency. The date resolution service
 * resolves both dates and a date range in one call. The constructor puts the endpoints in
 * ascending order and reduces each one to date-only or date-and-time form. It then builds the
 * frequency from the resolved range under the limits from the frequency service. All three values
 * are fixed at construction and exposed read-only.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using ModelServices = BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Simple class that holds the parameters to an intraday request.
    /// Coordinates the resolution of the start and end dates and times, as well as the frequency setting.
    /// </summary>
    public class IntradayPeriod
    {
        private readonly IntradayDateTime _startDateTime;
        public IntradayDateTime StartDateTime
        {
            get { return _startDateTime; }
        }

        private readonly IntradayDateTime _endDateTime;
        public IntradayDateTime EndDateTime
        {
            get { return _endDateTime; }
        }

        private readonly IntradayFrequency _frequency;
        public IntradayFrequency Frequency
        {
            get { return _frequency; }
        }

        public IntradayPeriod(
            ContextRelativeDate startDate,
            ContextRelativeDate endDate,
            FrequencySetting frequency,
            IFrequencyService freqLimts,
            IDateResolutionService dateResolutionService,
            TimeZoneInfo timezone)
        {
            Contract.Requires(null != startDate);
            Contract.Requires(null != endDate);
            Contract.Requires(null != frequency);
            Contract.Requires(null != freqLimts);
            Contract.Requires(null != dateResolutionService);

            var resolvedInfo = dateResolutionService.ResolvePeriodInfo(startDate, endDate, timezone);

            // Reversed endpoints are swapped so start never follows end; the resolved DateRange is
            // carried over unchanged, so the frequency below is built from the same range either
            // way.
            if(resolvedInfo.AbsoluteStartDateTime > resolvedInfo.AbsoluteEndDateTime)
            {
                resolvedInfo = new ModelServices.ResolvedPeriodInfo(resolvedInfo.AbsoluteEndDateTime, resolvedInfo.AbsoluteStartDateTime, resolvedInfo.DateRange);
            }

            // Start and end are converted independently, so one may come out date-only while the
            // other carries a time of day.
            _startDateTime = ConvertToIntradayDateTime(resolvedInfo.AbsoluteStartDateTime);
            _endDateTime = ConvertToIntradayDateTime(resolvedInfo.AbsoluteEndDateTime);
            _frequency = IntradayFrequencyFactory.CreateIntradayFrequency(frequency, resolvedInfo.DateRange, freqLimts);
        }

        /// <summary>
        /// Convert an intraday time to an IntradayDateTime
        /// </summary>
        /// <param name="absoluteDateTime">The intraday time</param>
        /// <returns>An object containing the information in the DateTime</returns>
        /// <remarks>The timezone component of the DateTime is disregarded.</remarks>
        internal static IntradayDateTime ConvertToIntradayDateTime(DateTime absoluteDateTime)
        {
            // A value exactly at midnight is treated as a date with no time, so 00:00:00 goes to
            // FromDate, while 09:30:15.250 goes to FromDateTime as 9, 30, 15, with the
            // milliseconds dropped.
            if (absoluteDateTime.TimeOfDay != TimeSpan.Zero)
            {
                return IntradayDateTime.FromDateTime(absoluteDateTime.Year, absoluteDateTime.Month, absoluteDateTime.Day, absoluteDateTime.Hour, absoluteDateTime.Minute, absoluteDateTime.Second);
            }
            else
            {
                return IntradayDateTime.FromDate(absoluteDateTime.Year, absoluteDateTime.Month, absoluteDateTime.Day);
            }
        }
    }
}
