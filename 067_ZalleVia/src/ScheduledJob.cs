using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace ZalleVia
{
    /// <summary>
    /// Represents a job that is scheduled.
    /// </summary>
    internal class ScheduledJob
    {
        /// <summary>
        /// Gets or sets the id of the associated app.
        /// </summary>
        [JsonProperty("file_id")]
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the name of the associated app.
        /// </summary>
        [JsonProperty("file_name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the path of the associated app.
        /// </summary>
        [JsonProperty("file_path")]
        public string Path { get; set; }

        /// <summary>
        /// Converter from the ALVATEC tray JSON format to the Atlas-wide generic format.
        /// </summary>
        public static implicit operator CloudRefreshFileInfo(ScheduledJob job)
        {
            // A null job converts to null rather than throwing, so an implicit conversion of a
            // missing entry yields no file info.
            if (job == null)
            {
                return null;
            }

            // Only Id, Name and Path are carried over; any other properties of the target keep
            // their defaults.
            return new CloudRefreshFileInfo
            {
                Id = job.Id,
                Name = job.Name,
                Path = job.Path,
            };
        }
    }
}
