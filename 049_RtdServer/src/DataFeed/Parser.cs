/*
 * Converts datafeed strings to dates, times, integers and doubles using the invariant culture.
 * Each Parse method throws on bad input, and its Try counterpart wraps it through TryParseHelper,
 * which turns any exception into false with a default result.
 */
using System;
using System.Globalization;

namespace RtdServer.DataFeed
{
    /// <summary>
    ///   Helper functions for parsing datafeed Response Strings.
    /// </summary>
    internal static class Parser
    {
        /// <summary>
        ///   Parses a given datafeed time string, e.g. "0100.0" for "1AM"
        /// </summary>
        /// <param name = "time">datafeed time string</param>
        /// <returns>this time as a TimeSpan</returns>
        public static TimeSpan ParseTime(string time)
        {
            TimeSpan parsedTime;
            // Accepts only the exact patterns listed in Constants.DatafeedTimeFormats.
            if (!TimeSpan.TryParseExact(time, Constants.DatafeedTimeFormats, CultureInfo.InvariantCulture, out parsedTime))
                throw new Exception(time + " is not a valid DataFeed time string");

            return parsedTime;
        }

        public static bool TryParseTime(string time, out TimeSpan result)
        {
            return TryParseHelper(time, ParseTime, out result);
        }

        public static DateTime ParseDate(string date)
        {
            DateTime parsedDate;
            // The date must be exactly eight digits, year then month then day; the result has no
            // time component.
            if (!DateTime.TryParseExact(date, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out parsedDate))
                throw new Exception(date + " is not a valid DataFeed date string");

            return parsedDate;
        }

        public static bool TryParseDate(string date, out DateTime result)
        {
            return TryParseHelper(date, ParseDate, out result);
        }

        /// <summary>
        /// Produces the same yyyyMMdd form that ParseDate accepts, so the date part round-trips.
        /// </summary>
        public static string ToDataFeedString(this DateTime date)
        {
            return date.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// NumberStyles.Integer allows surrounding whitespace and a leading sign only.
        /// </summary>
        private const NumberStyles DataFeedIntegerFormat = NumberStyles.Integer;
        /// <summary>
        /// Allows surrounding whitespace, a leading sign and a decimal point, but no thousands
        /// separators or exponent, so "1,234.5" and "1e3" fail.
        /// </summary>
        private const NumberStyles DataFeedDecimalFormat = NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint;

        public static bool TryParseInt(string s, out int result)
        {
            return TryParseHelper(s, ParseInt, out result);
        }

        public static int ParseInt(string s)
        {
            return int.Parse(s, DataFeedIntegerFormat, CultureInfo.InvariantCulture);
        }

        public static bool TryParseDouble(string s, out double result)
        {
            return TryParseHelper(s, ParseDouble, out result);
        }

        public static double ParseDouble(string s)
        {
            return double.Parse(s, DataFeedDecimalFormat, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Catches every exception, so a null string, a format error or an overflow all return
        /// false with default(T).
        /// </summary>
        private static bool TryParseHelper<T>(string s, Func<string, T> parser, out T result)
        {
            try
            {
                result = parser(s);
                return true;
            }
            catch (Exception)
            {
                result = default(T);
                return false;
            }
        }
    }
}
