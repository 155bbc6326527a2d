using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Encapsulates various DateTime representations needed by the Time and Sales server. This class
    /// helps provide compatible enough DateTimes/Dates/Times which have their own Api surface without
    /// unnecessarily duplicating code since all time is returned from a native DateTime underneath
    /// the facade layer.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class TimeSalesDateTime : IEquatable<TimeSalesDateTime>
    {
        /// <summary>
        /// The DateTime that is encapsulated by this class. Has no specific accessor but rather
        /// is accessed via a number of methods.
        /// </summary>
        [JsonProperty("Date Time")]
        [JsonConverter(typeof(IsoDateTimeConverter))]
        private readonly DateTime _dateTime;

        /// <summary>
        /// Indicates whether the value which was set also contained date information or if this
        /// DateTime only has time information and the date should be ignored.
        /// </summary>
        [JsonProperty("Has Date Info")]
        private readonly bool _hasDateInfo;

        /// <summary>
        /// Indicates whether the value which was set also contained time information or if this
        /// DateTime only has date information and the time should be ignored.
        /// </summary>
        [JsonProperty("Has Time Info")]
        private readonly bool _hasTimeInfo;

        /// <summary>
        /// This returns the stored value, which also carries a placeholder date or time when only
        /// one part was set.
        /// </summary>
        internal DateTime DateTime
        {
            get { return _dateTime; }
        }

        internal bool HasDateInfo
        {
            get { return _hasDateInfo; }
        }

        internal bool HasTimeInfo
        {
            get { return _hasTimeInfo; }
        }

        /// <summary>
        /// Private constructor only used by serialization.
        /// </summary>
        [JsonConstructor]
        private TimeSalesDateTime()
        {
        }

        /// <summary>
        /// Private constructor. Use the factory methods for creating new instances of this class.
        /// </summary>
        private TimeSalesDateTime(DateTime dateTime, bool containsDateInfo, bool containsTimeInfo)
        {
            // DateTime is a value type, so this check always holds.
            Contract.Requires(dateTime != null);
            
            _dateTime = dateTime;
            _hasDateInfo = containsDateInfo;
            _hasTimeInfo = containsTimeInfo;
        }

        /// <summary>
        /// Creates a TimeSalesDateTime value given the date constituents
        /// </summary>
        public static TimeSalesDateTime FromDate(int year, int month, int day)
        {
            return new TimeSalesDateTime(new DateTime(year, month, day), true, false);
        }

        /// <summary>
        /// Creates a TimeSalesDateTime value given the time constituents
        /// </summary>
        public static TimeSalesDateTime FromTime(int hour, int minute, int second)
        {
            // Time-only values use the placeholder date 1900-01-01, which is ignored because date
            // info is false.
            return new TimeSalesDateTime(new DateTime(1900, 1, 1, hour, minute, second), false, true);
        }

        /// <summary>
        /// Creates a TimeSalesDateTime given both the date and time constituents
        /// </summary>
        public static TimeSalesDateTime FromDateTime(int year, int month, int day, int hour, int minute, int second)
        {
            return new TimeSalesDateTime(new DateTime(year, month, day, hour, minute, second), true, true);
        }

        /// <summary>
        /// Returns the TimeSalesDateTime adjusting for the specified target timezone
        /// </summary>
        /// <param name="dt">DateTime in GMT</param>
        /// <param name="timezone">Timezone to convert GMT time to</param>
        public static TimeSalesDateTime ConvertFromGmtToTimeZone(TimeSalesDateTime dt, TimeZoneWrapper timezone)
        {
            Contract.Requires(timezone != null);
            Contract.Requires(!timezone.Equals(TimeZoneWrapper.UnknownTimeZone));
            Contract.Requires(dt != null);

            // Date-only and empty values skip time zone conversion, because shifting them could
            // move the date.
            if (!dt._hasTimeInfo)
                return dt;

            // The date and time flags carry over, so a time-only value can wrap past midnight on
            // its placeholder date without the date being shown.
            return new TimeSalesDateTime(dt._dateTime.ConvertTimeFromTimeAndSalesUtc(timezone.GmtOffset), dt._hasDateInfo, dt._hasTimeInfo);
        }

        /// <summary>
        /// Gets the Empty DateTime, which has no date or time to it and will return empty strings
        /// whenever the constituent parts are requested. Generally this DateTime's purpose is to
        /// indicate to the server not to specify any time so it can return the most recent data
        /// available by default.
        /// </summary>
        public static TimeSalesDateTime Now
        {
            // Despite its name, this is the empty value: both flags are false, so both string
            // getters return empty and no date or time is sent.
            get { return new TimeSalesDateTime(new DateTime(1900, 1, 1), false, false); }
        }

        /// <summary>
        /// An empty string here means no date, which makes the wrappers leave the date parameter
        /// out.
        /// </summary>
        public string GetyyyyMMdd()
        {
            if (!_hasDateInfo)
                return String.Empty;

            return _dateTime.ToString(Fetcher_Globals.RTDateFormat);
        }

        /// <summary>
        /// An empty string here means no time, which the wrappers replace with a default or leave
        /// out.
        /// </summary>
        public string GetHHmmss()
        {
            if (!_hasTimeInfo)
                return String.Empty;

            return _dateTime.ToString(Fetcher_Globals.RTTimeStampFormat);
        }

        public DateTime GetDateTime()
        {
            return _dateTime;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (Object.ReferenceEquals(this, obj))
            {
                return true;
            }

            if (!(obj is TimeSalesDateTime))
            {
                return false;
            }

            return Equals(obj as TimeSalesDateTime);
        }

        public bool Equals(TimeSalesDateTime other)
        {
            if (other == null)
            {
                return false;
            }

            if (Object.ReferenceEquals(this, other))
            {
                return true;
            }

            // Equality compares only the formatted parts, so values that differ in unused parts or
            // below a second compare equal, and two empty values are equal.
            return GetyyyyMMdd().Equals(other.GetyyyyMMdd()) && GetHHmmss().Equals(other.GetHHmmss());
        }

        public override int GetHashCode()
        {
            // The hash uses the same formatted strings as Equals, so values that compare equal
            // always hash the same.
            return GetyyyyMMdd().GetHashCode() ^ GetHHmmss().GetHashCode();
        }
    }
}
