using System;
using System.Globalization;
using Newtonsoft.Json;

namespace BelraFen.Contracts
{
    /// <summary>
    /// A settings section's last update (UTC, kept as the service writes it: "yyyy-MM-ddTHH:mm:ss.fffZ")
    /// and the group its user belongs to.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class SettingsMetadata
    {
        private const string TimestampFormat = "yyyy-MM-ddTHH:mm:ss.fffZ";

        [JsonProperty]
        public string GroupName { get; set; }

        [JsonProperty]
        public DateTime? LastUpdate { get; private set; }

        /// <summary>
        /// A null or empty timestamp clears the last update.
        /// </summary>
        public void SetTimestamp(string timestamp)
        {
            LastUpdate = string.IsNullOrEmpty(timestamp) ? (DateTime?)null : StringToDateTimeUtc(timestamp);
        }

        public static string DateTimeUtcToString(DateTime dateTime)
        {
            return dateTime.ToUniversalTime().ToString(TimestampFormat, CultureInfo.InvariantCulture);
        }

        public static DateTime StringToDateTimeUtc(string timestamp)
        {
            return DateTime.Parse(timestamp, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
        }
    }
}
