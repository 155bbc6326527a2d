/*
 * Wraps a TimeSalesDateTime behind factory methods and two shared marker instances, Now and
 * BeginningOfToday, which callers test by reference identity rather than by value. IntradayRequest
 * relies on this: it skips the time-sales fetch when StartTime is Now and rejects BeginningOfToday
 * as an end time.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System.Diagnostics.Contracts;

    public class IntradayDateTime
    {
        public readonly TimeSalesDateTime TimeSalesDateTime;

        private static readonly IntradayDateTime _beginningOfToday = new IntradayDateTime(TimeSalesDateTime.Now);

        private static readonly IntradayDateTime _now = new IntradayDateTime(TimeSalesDateTime.Now);

        /// <summary>
        /// Private, so every instance comes from one of the factories or is one of the two static
        /// markers.
        /// </summary>
        private IntradayDateTime(TimeSalesDateTime tsDateTime)
        {
            Contract.Requires(tsDateTime != null);

            this.TimeSalesDateTime = tsDateTime;
        }

        public static IntradayDateTime FromDate(int year, int month, int day)
        {
            return new IntradayDateTime(TimeSalesDateTime.FromDate(year, month, day));
        }

        public static IntradayDateTime FromTime(int hour, int minute, int second)
        {
            return new IntradayDateTime(TimeSalesDateTime.FromTime(hour, minute, second));
        }

        public static IntradayDateTime FromDateTime(
                int year,
                int month,
                int day,
                int hour,
                int minute,
                int second)
        {
            return new IntradayDateTime(TimeSalesDateTime.FromDateTime(year, month, day, hour, minute, second));
        }

        public static IntradayDateTime BeginningOfToday
        {
            get
            {
                return _beginningOfToday;
            }
        }

        public static IntradayDateTime Now
        {
            get
            {
                return _now;
            }
        }

        public bool IsNow
        {
            get
            {
                // Identity, not value, decides the answer: a value built by FromDateTime for the
                // current moment is not Now, and _beginningOfToday is never Now even though both
                // markers are built from TimeSalesDateTime.Now.
                return object.ReferenceEquals(this, IntradayDateTime.Now);
            }
        }

        public bool IsBeginningOfToday
        {
            get
            {
                return object.ReferenceEquals(this, IntradayDateTime.BeginningOfToday);
            }
        }
    }
}
