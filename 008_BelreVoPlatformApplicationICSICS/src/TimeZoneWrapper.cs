/*
 * Wraps a fixed GMT offset, or no offset for the unknown zone. Any instance without an offset
 * equals UnknownTimeZone, including one Json.NET builds without a "TimeSpan" value. Compare zones
 * with Equals rather than by reference.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;

    using Newtonsoft.Json;

    [JsonObject(MemberSerialization.OptIn)]
    public class TimeZoneWrapper : IEquatable<TimeZoneWrapper>
    {
        /// <summary>
        /// Null marks the unknown zone.
        /// </summary>
        [JsonProperty("TimeSpan")]
        private readonly TimeSpan? _gmtOffset;

        /// <summary>
        /// Throws for the unknown zone, so callers must compare against UnknownTimeZone first.
        /// </summary>
        public TimeSpan GmtOffset
        {
            get
            {
                if (_gmtOffset.HasValue)
                {
                    return _gmtOffset.Value;
                }
                throw new InvalidOperationException("Unkown TimeZone does not have GMT_OFFSET");
            }
        }

        [JsonConstructor]
        private TimeZoneWrapper()
        {
            // Json.NET builds through this constructor. Without a "TimeSpan" value the result
            // equals UnknownTimeZone.
            _gmtOffset = null;
        }

        public TimeZoneWrapper(TimeSpan gmtOffset)
        {
            _gmtOffset = gmtOffset;
        }

        /// <summary>
        /// A shared instance with no offset; other instances without an offset are equal to it but
        /// are different objects.
        /// </summary>
        public static TimeZoneWrapper UnknownTimeZone { get { return _unknownTimeZone; } }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            if (!(obj is TimeZoneWrapper))
            {
                return false;
            }

            return this.Equals(obj as TimeZoneWrapper);
        }

        public bool Equals(TimeZoneWrapper other)
        {
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // comparing null with some object that is has gmtOffset values
            if (!_gmtOffset.HasValue)
            {
                // When this has no offset, the two are equal only if the other lacks one too.
                return !other._gmtOffset.HasValue;
            }
            if (!other._gmtOffset.HasValue)
            {
                // Reached only when this has an offset, so the result here is always false.
                return !_gmtOffset.HasValue;
            }

            // Both have offsets: +5h against +5h is equal, +5h against +5h30m is not.
            return _gmtOffset.Value.Equals(other._gmtOffset.Value);
        }

        public override int GetHashCode()
        {
            // The unknown zone hashes to 0, and so does a zero offset, because TimeSpan.Zero has
            // zero ticks; the two collide but stay unequal.
            return _gmtOffset.HasValue ? _gmtOffset.Value.GetHashCode() : 0;
        }

        /// <summary>
        /// Built through the private constructor, so it holds no offset.
        /// </summary>
        private static readonly TimeZoneWrapper _unknownTimeZone = new TimeZoneWrapper();
    }
}
