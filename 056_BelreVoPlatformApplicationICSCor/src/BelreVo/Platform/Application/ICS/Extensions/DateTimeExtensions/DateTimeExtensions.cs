using System;
using System.Diagnostics.Contracts;
using System.Globalization;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;

namespace BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions
{
    /// <summary>
    /// This class provides all the required extensions to DateTime data type.
    /// </summary>
    public static class DateTimeExtensions
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(DateTimeExtensions));

        private const string yyyyMMddFormat = "yyyyMMdd";

        private const string HHmmssfff = "HHmmssfff";

        ///the Julian date offset used by ALVATEC Chart
        ///NOTE: this offset is odd and is not satisfactory. It was confirmed that the date offset
        ///of the epoch date 1990/1/1 to 1900/1/1 is 2 days.  ICS returns the wrong julian date
        ///for old dates (before 1920) so that is why we don't use ICS' julian date methods.
        private const int ALVATECChartJulianDateOffset = 2; 

        /// <summary>
        /// Convert DateTime into string of format "yyyyMMdd"
        /// </summary>
        /// <param name="dateTime">DateTime instance to convert</param>
        /// <returns>DateTime as a string formatted as "yyyyMMdd"</returns>
        public static string ToyyyyMMdd(this DateTime dateTime)
        {
            //NA Aware
            if (dateTime == NA.Val) return NA.NAFromT<string>();

            // Uses the current culture's calendar, since no format provider is passed.
            return dateTime.ToString(yyyyMMddFormat);
        }


        /// <summary>
        /// Determines whether the startDate and endDate have different calendar dates according to the given timezone.
        /// </summary>
        /// <param name="startDate">The start date in UTC time.  Could be NA.</param>
        /// <param name="endDate">The end date in UTC time.  Could be NA.</param>
        /// <param name="timeZone">The time zone.</param>
        /// <returns>true if the two dates are on different calendar dates</returns>
        public static bool ContainsDayRollover(DateTime startDate, DateTime endDate, TimeZoneInfo timeZone)
        {
            // Both sides must be UTC or Unspecified; a Local value throws when it is converted
            // from UTC with a different zone. NA values are left alone, so two NA inputs compare
            // equal.
            return (startDate.NaAwareConvertTimeFromUtc(timeZone).Date != endDate.NaAwareConvertTimeFromUtc(timeZone).Date);
        }

        /// <summary>
        /// Convert DateTime into string of format "HHmmssfff"
        /// </summary>
        /// <param name="dateTime">DateTime instance to convert</param>
        /// <returns>DateTime as a string formatted as "HHmmssfff"</returns>
        public static string ToHHmmssfff(this DateTime dateTime)
        {
            //NA Aware
            if (dateTime == NA.Val) return NA.NAFromT<string>();

            // Example: 09:05:03.007 becomes "090503007".
            return dateTime.ToString(HHmmssfff);
        }

        /// <summary>
        /// Convert a date string of format "yyyyMMdd" into DateTime
        /// </summary>
        /// <param name="date">String to convert</param>
        /// <returns>A DateTime for input string</returns>
        public static DateTime FromyyyyMMddToDateTime(this string date)
        {
            //NA Aware
            if (date == NA.Val) return NA.NAFromT<DateTime>();

            DateTime result;
            // The input must be exactly eight digits in yyyyMMdd form; anything else, including
            // null, is NA.
            if (!DateTime.TryParseExact(date, yyyyMMddFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
                return NA.NAFromT<DateTime>();

            return result;
        }


        /// <summary>
        /// Convert the given DateTime from UTC to TimeAndSales local time,
        /// retaining the DATE from the original (not the converted) time.
        /// </summary>
        /// <param name="toConvert">DateTime to convert</param>
        /// <param name="timezone">TimeZone to convert to</param>
        /// <returns>The converted DateTime</returns>
        public static DateTime ConvertTimeOfDayOnlyFromUtc(this DateTime toConvert, TimeZoneInfo timezone)
        {
            var convertedTime = ConvertTimeFromTimeAndSalesUtc(toConvert, timezone);
            // The date is kept from the input even if the offset moved the time across midnight.
            // Example: 23:00 UTC with -05:00 gives 18:00 on the same input date.
            return toConvert.Date + convertedTime.TimeOfDay;
        }

        /// <summary>
        /// Convert the given DateTime from TimeAndSales local to UTC time,
        /// retaining the DATE from the original (TimeAndSales local, not UTC) time.
        /// </summary>
        /// <param name="toConvert">DateTime to convert</param>
        /// <param name="timezone">TimeZone to convert from</param>
        /// <returns>The converted DateTime</returns>
        public static DateTime ConvertTimeOfDayOnlyToUtc(this DateTime toConvert, TimeZoneInfo timezone)
        {
            var convertedTime = ConvertTimeToTimeAndSalesUtc(toConvert, timezone);
            // Same rule toward UTC: the local date is kept and only the time of day moves.
            return toConvert.Date + convertedTime.TimeOfDay;
        }

        /// <summary>
        /// This method gets the alvatec chart representation of Date. Its same as Julian with base date 1-1-1900. 
        /// </summary>
        /// <param name="dateTime">The date time.</param>
        /// <param name="targetTimezone">The target timezone.</param>
        /// <returns>alvatec chart representation of Date</returns>
        public static double ToAlvatecChartJulianDecimal(this DateTime dateTime, TimeZoneInfo targetTimezone)
        {
            // The offset comes from the present moment, not from the given date; see
            // ConvertTimeFromTimeAndSalesUtc.
            return ConvertTimeFromTimeAndSalesUtc(dateTime, targetTimezone).ToAlvatecChartJulianDecimal();
        }

        /// <summary>
        /// This method gets the alvatec chart representation of Date. Its same as Julian with base date 1-1-1900. 
        /// </summary>
        /// <param name="dateTime">The date time.</param>
        /// <param name="targetTimezoneUtcOffset">The target timezone utc offset.</param>
        /// <returns>alvatec chart representation of Date</returns>
        public static double ToAlvatecChartJulianDecimal(this DateTime dateTime, TimeSpan targetTimezoneUtcOffset)
        {
            return ConvertTimeFromTimeAndSalesUtc(dateTime, targetTimezoneUtcOffset).ToAlvatecChartJulianDecimal();
        }

        /// <summary>
        /// Convert the given DateTime to an AlvatecChart julian decimal value.  This method assumes the
        /// DateTime is UTC.
        /// NOTE: This method does not return the same julian values as ics.
        /// It was confirmed that the date offset
        /// of the epoch date 1990/1/1 to 1900/1/1 is 2 days.  ICS returns the wrong julian date
        /// for old dates (before 1920) so that is why we don't use ICS' julian date methods.
        /// </summary>
        /// <param name="dateTime">A UTC DateTime to convert to a julian value</param>
        /// <returns>A julian decimal value</returns>
        public static double ToAlvatecChartJulianDecimal(this DateTime dateTime)
        {
            //NA Aware
            if (dateTime == NA.Val) return NA.NAFromT<double>();

            // This base date has Unspecified kind; the subtraction ignores Kind, so the input kind
            // does not change the result.
            var baseDate = new DateTime(1900, 1, 1);

            // Example: 1900-01-02 12:00 gives 1.5 days plus 2, so 3.5.
            return dateTime.Subtract(baseDate).TotalDays + ALVATECChartJulianDateOffset;
        }
          

        /// <summary>
        /// Convert an alvatec chart julian decimal value into a UTC DateTime.
        /// NOTE: This method does not return the same julian values as ics.
        /// It was confirmed that the date offset
        /// of the epoch date 1990/1/1 to 1900/1/1 is 2 days.  ICS returns the wrong julian date
        /// for old dates (before 1920) so that is why we don't use ICS' julian date methods.
        /// </summary>
        /// <param name="dateTime">An alvatec chart julian decimal value</param>
        /// <returns>The converted DateTime</returns>
        internal static DateTime FromAlvatecChartJulianDecimal(double dateTime)
        {
            //NA Aware
            if (dateTime == NA.Val) return NA.NAFromT<DateTime>();

            try
            {
                var baseDate = new DateTime(1900, 1, 1);

                // TimeSpan.FromDays rounds to milliseconds and throws OverflowException for huge
                // or NaN input; Add throws ArgumentOutOfRangeException past year 9999, which this
                // catch does not handle.
                var timeSpan = TimeSpan.FromDays(dateTime - ALVATECChartJulianDateOffset);

                return baseDate.Add(timeSpan);
            }
            catch (OverflowException)
            {
                return NA.NAFromT<DateTime>();
            }
        }

        /// <summary>
        /// Converts an ALVATEC julian date decimal to UTC date.  This should only
        /// be used when the julian date represents a UTC date.
        /// </summary>
        /// <param name="dateTime">the date to be converted</param>
        /// <returns>a new date that is UTC</returns>
        public static DateTime UtcFromAlvatecChartJulianDecimal(this double dateTime)
        {
            // Only the Kind flag is set; the ticks are not shifted.
            return DateTime.SpecifyKind(FromAlvatecChartJulianDecimal(dateTime), DateTimeKind.Utc);
        }

        /// <summary>
        /// Convert a DateTime to a different time zone.  This method assumes that the DateTime is already
        /// in the correct time zone for a time and sales timestamp and it simply adds the utc offset
        /// for the destination time zone to it.  This method should never be used to convert between
        /// two different time zones.
        /// </summary>
        /// <param name="dateTime">The DateTime to convert</param>
        /// <param name="destinationTimeZone">The time zone to adjust the DateTime for</param>
        /// <returns>The converted DateTime</returns>
        public static DateTime ConvertTimeFromTimeAndSalesUtc(this DateTime dateTime, TimeZoneInfo destinationTimeZone)
        {
            //NA Aware
            if (dateTime == NA.Val) return NA.NAFromT<DateTime>();

            // GetUtcOffset(DateTime.Now) uses today's daylight status, so an old timestamp is
            // shifted by today's offset, not by the offset in force on its own date.
            var utcOffset = destinationTimeZone.GetUtcOffset(DateTime.Now);
            
            return dateTime + utcOffset;
        }

        /// <summary>
        /// Convert a DateTime to a different time zone.  This method assumes that the DateTime is already
        /// in the correct time zone for a time and sales timestamp and it simply adds the utc offset
        /// for the destination time zone to it.  This method should never be used to convert between
        /// two different time zones.
        /// </summary>
        /// <param name="dateTime">The DateTime to convert</param>
        /// <param name="utcOffset">The utc offset of the time zone to adjust the DateTime to</param>
        /// <returns>The converted DateTime</returns>
        public static DateTime ConvertTimeFromTimeAndSalesUtc(this DateTime dateTime, TimeSpan utcOffset)
        {
            //NA Aware
            if (dateTime == NA.Val) return NA.NAFromT<DateTime>();

            // The result keeps the input's Kind; no zone rules apply.
            return dateTime + utcOffset;
        }

        /// <summary>
        /// Convert a DateTime to a UTC time.  This method assumes that the DateTime is already
        /// in the correct time zone for a time and sales timestamp and it simply subtracts the utc offset
        /// it to translate it to UTC.  This method should never be used to convert between
        /// two different time zones.
        /// </summary>
        /// <param name="dateTime">The DateTime to convert</param>
        /// <param name="sourceTimeZone">The time zone to convert the DateTime from</param>
        /// <returns>The converted DateTime</returns>
        public static DateTime ConvertTimeToTimeAndSalesUtc(DateTime dateTime, TimeZoneInfo sourceTimeZone)
        {
            //NA Aware
            if (dateTime == NA.Val) return NA.NAFromT<DateTime>();

            // As in the forward conversion, the offset is today's, not the one in force on the
            // given date.
            var utcOffset = sourceTimeZone.GetUtcOffset(DateTime.Now);

            dateTime -= utcOffset;

            // Marked Utc after the shift so later conversions treat it as UTC.
            return DateTime.SpecifyKind(dateTime, DateTimeKind.Utc);
        }

        /// <summary>
        /// Convert an alvatec chart julian decimal value into a UTC DateTime.
        /// </summary>
        /// <param name="dateTime">An alvatec chart julian decimal value</param>
        /// <param name="alvatecChartTimezone">The offset timezone to adjust result for (will be forced to UTC)</param>
        /// <returns>The converted DateTime</returns>
        public static DateTime FromAlvatecChartJulianDecimal(this double dateTime, TimeZoneInfo alvatecChartTimezone)
        {
            // An NA input stays NA through both steps, since each returns the sentinel unchanged.
            return ConvertTimeToTimeAndSalesUtc(FromAlvatecChartJulianDecimal(dateTime), alvatecChartTimezone);
        }

        /// <summary>
        /// Creates a DateTime by combining date and time
        /// in format yyyymmdd and hhmmssmmm.
        /// </summary>
        /// <param name="date">An integer yyyymmdd</param>
        /// <param name="time">An integer hhmmssmmm</param>
        /// <returns>new DATETIME instance</returns>
        public static DateTime FromDateAndTime(this int date, int time)
        {
            // Example: 20240315 gives year 2024, leaving 315 for month 3 and day 15.
            var year = ExtractFromIntByFactor(ref date, 10000);
            if (year < 1 || year > 9999)
                return NA.Val;

            var month = ExtractFromIntByFactor(ref date, 100);
            if (month < 1 || month > 12)
                return NA.Val;

            var day = date;
            // The upper day bound is left to the DateTime constructor, which rejects dates like 31
            // February and lands in the catch.
            if (day < 1)
                return NA.Val;

            // Example: time 93015250 gives hour 9, minute 30, second 15 and millisecond 250;
            // negative inputs give negative parts and are rejected.
            var hour = ExtractFromIntByFactor(ref time, 10000000);
            if (hour < 0 || hour > 23)
                return NA.Val;

            var minute = ExtractFromIntByFactor(ref time, 100000);
            if (minute < 0 || minute > 59)
                return NA.Val;

            var second = ExtractFromIntByFactor(ref time, 1000);
            if (second < 0 || second > 59)
                return NA.Val;

            var millisecond = time;
            if (millisecond < 0 || millisecond > 999)
                return NA.Val;

            try
            {
                // The result has Unspecified kind.
                return new DateTime(year, month, day, hour, minute, second, millisecond);
            }
            catch
            {
                return NA.Val;
            }
        }

        private static int ExtractFromIntByFactor(ref int input, int factor)
        {
            // Integer division truncates toward zero, so negative inputs keep their sign in both
            // quotient and remainder.
            var result = input / factor;
            input = input % factor;
            return result;
        }

        /// <summary>
        /// Convert the given DateTime from UTC time to the given time zone.
        /// </summary>
        /// <param name="dateTime">The datetime to convert</param>
        /// <param name="timezone">The timezone to convert to</param>
        /// <returns>The converted datetime</returns>
        public static DateTime NaAwareConvertTimeFromUtc(this DateTime dateTime, TimeZoneInfo timezone)
        {
            if (dateTime == NA.Val)
                return NA.Val;

            // Throws if dateTime has Local kind and timezone is not the local zone; a null
            // timezone also throws.
            return TimeZoneInfo.ConvertTimeFromUtc(dateTime, timezone);
        }

        /// <summary>
        /// Convert the given DateTime to UTC time from the given time zone.
        /// </summary>
        /// <param name="dateTime">The datetime to convert.</param>
        /// <param name="sourceTimeZone">The time zone the datetime is in.</param>
        /// <returns>The UTC time represented by the datetime or NA.Val if the supplied datetime is invalid.</returns>
        public static DateTime NaAwareConvertTimeToUtc(this DateTime dateTime, TimeZoneInfo sourceTimeZone)
        {
            // DateTime is a value type, so this check always holds.
            Contract.Requires(dateTime != null);
            Contract.Requires(sourceTimeZone != null);

            if (dateTime == NA.Val)
                return NA.Val;

            // UTC input is returned unchanged, whatever sourceTimeZone says.
            if (dateTime.Kind == DateTimeKind.Utc)
                return dateTime;

            // A Local value tagged with another zone cannot be converted by the framework without
            // an exception, so it is logged and turned into NA instead.
            if (dateTime.Kind == DateTimeKind.Local && !sourceTimeZone.Equals(TimeZoneInfo.Local))
            {
                Log.ErrorFormat("Error converting DateTime to UTC: DateTime is Local, but time zone given is not:Local Time Zone-{0}  Given Time Zone-{1}",
                    TimeZoneInfo.Local.Id, sourceTimeZone.Id);
                return NA.Val;
            }
            
            //http://msdn.microsoft.com/en-us/library/system.timezoneinfo.converttimetoutc.aspx
            var invalidOtherwiseUndefined = sourceTimeZone.IsInvalidTime(dateTime);
            TimeSpan adjustmentAmount;

            // A time skipped by the spring-forward jump has no UTC mapping; it is moved forward by
            // the daylight delta, for example 02:30 becomes 03:30 with a one-hour delta.
            if (invalidOtherwiseUndefined)
            {
                if (TryGetDaylightSavingsAdjustmentAmount(sourceTimeZone, dateTime, out adjustmentAmount))
                {
                    Log.WarnFormat("Converting a local time that is invalid to UTC (it is a time that is skipped when we go forward an hour):{0}",
                        dateTime.ToString(CultureInfo.InvariantCulture));
                    
                    dateTime = dateTime.Add(adjustmentAmount);
                }
                else
                {
                    Log.ErrorFormat("Error converting DateTime to UTC: DateTime is invalid and doesn't have any daylight savings adjustment amount:Time Zone:{0}  DateTime:{1}",
                        TimeZoneInfo.Local.Id, dateTime.ToString(CultureInfo.InvariantCulture));
                    return NA.Val;
                }
            }

            // Ambiguous times are only logged; the framework resolves them to standard time.
            if (sourceTimeZone.IsAmbiguousTime(dateTime))
                Log.WarnFormat("Converting a local time that is ambiguous to UTC (it is a time that is repeated when we go back an hour):{0}",
                    dateTime.ToString(CultureInfo.InvariantCulture));

            try
            {
                 return TimeZoneInfo.ConvertTimeToUtc(dateTime, sourceTimeZone);
            }
            catch (Exception ex)
            {
                Log.ErrorFormat("Unknown error trying to convert time to UTC time:{0}", ex.Message);
            }

            return NA.Val;
        }

        /// <summary>
        /// Returns the daylight delta of the rule whose range contains dateTime; false with a zero
        /// delta when none applies.
        /// </summary>
        private static bool TryGetDaylightSavingsAdjustmentAmount(TimeZoneInfo timeZone, DateTime dateTime, out TimeSpan adjustmentAmount)
        {
            Contract.Requires(timeZone != null);
            Contract.Requires(dateTime != null);

            //Get the adjustment amount that this date requires if it is the beginning of the daylight savings time (meaning the forward an hour part)
            if (!timeZone.SupportsDaylightSavingTime)
            {
                adjustmentAmount = TimeSpan.Zero;
                return false;
            }

            //http://msdn.microsoft.com/en-us/library/system.timezoneinfo.adjustmentrule.aspx
            var adjustmentRules = timeZone.GetAdjustmentRules();
            if (adjustmentRules.Length == 0)
            {
                //We should never get here, because if it supports daylight savings time, there should always be at least one adjustment rule
                Log.ErrorFormat("Encountered a time zone that supports daylight savings that doesn't have any dst adjustment rules:{0}",
                    timeZone.ToString());
                adjustmentAmount = TimeSpan.Zero;
                return false;
            }
            // With a single rule, its delta is used without checking its date range.
            if (adjustmentRules.Length == 1)
            {
                //If there is just one and it supports daylight savings time, then that means we are always observing daylight savings time
                adjustmentAmount = adjustmentRules[0].DaylightDelta;
                return true;
            }

            foreach (var adjustmentRule in adjustmentRules)
            {
                // Both range bounds are exclusive, so a dateTime equal to DateStart or DateEnd
                // matches no rule.
                if (dateTime.Ticks > adjustmentRule.DateStart.Ticks && dateTime.Ticks < adjustmentRule.DateEnd.Ticks)
                {
                    adjustmentAmount = adjustmentRule.DaylightDelta;
                    return true;
                }
            }

            //This should never happen because there is always an adjustment rule for the given year
            Log.ErrorFormat("Failed to get Daylight Savings adjustment amount for time zone:{0}, with DateTime:{1}",
                    timeZone.ToString(), dateTime.ToString(CultureInfo.InvariantCulture));
            adjustmentAmount = TimeSpan.Zero;
            return false;
        }

        /// <summary>
        /// Does a NA Aware add to a datetime
        /// </summary>
        /// <param name="dateTime">The datetime to add to.</param>
        /// <param name="toAdd">The timespan to add to the datetime.</param>
        public static DateTime NaAwareAdd(this DateTime dateTime, TimeSpan toAdd)
        {
            if (dateTime == NA.Val)
                return NA.Val;

            // DateTime.Add throws ArgumentOutOfRangeException when the result passes either end of
            // the DateTime range.
            return dateTime.Add(toAdd);
        }

        /// <summary>
        /// Does a NA Aware subtract to a datetime
        /// </summary>
        /// <param name="dateTime">The datetime to subtract from.</param>
        /// <param name="toSubtract">The timespan to subtract from the datetime.</param>
        public static DateTime NaAwareSubtract(this DateTime dateTime, TimeSpan toSubtract)
        {
            if (dateTime == NA.Val)
                return NA.Val;

            // Subtracting from values near the NA sentinel can move below DateTime.MinValue and
            // throw.
            return dateTime.Subtract(toSubtract);
        }

        /// <summary>
        /// Take the given DateTime and adjust it properly to the current time in the given time zone
        /// according to the DST rules, if it is flagged to do so.  This is used before calculation to 
        /// make sure that a fixed time (such as market close) is adjusted according to DST rules.
        /// </summary>
        /// <param name="dateTime">The DateTime to adjust for DST</param>
        /// <param name="timezone">The timezone to use for the DST adjustments</param>
        /// <param name="isFixedTime">Should this DateTime have DST rules applied</param>
        public static DateTime AdjustDateTimeForTimeZone(this DateTime dateTime, TimeZoneInfo timezone, bool isFixedTime)
        {
            // Values not marked as fixed time are returned unchanged.
            if (!isFixedTime) return dateTime;

            //1. Convert the given UTC time to the time zone in question... so we can find out what day we're on
            var timezoneAdjusted = dateTime.NaAwareConvertTimeFromUtc(timezone);

            //2. Subtract the difference between the hours/days to the given datetime to get the local time adjusted
            var diff = (dateTime.Date - timezoneAdjusted.Date).TotalDays;
            // Subtracts that day difference from the original UTC value, so only the date moves and the
            // time of day stays. An NA input is not checked here and shifts the sentinel.
            timezoneAdjusted = dateTime.AddDays(-diff);

            //3. And return the adjusted time
            return timezoneAdjusted;
        }
    }
}
