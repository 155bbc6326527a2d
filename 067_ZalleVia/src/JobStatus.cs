using System.Runtime.Caching;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace ZalleVia
{
    /// <summary>
    /// Represents the status of a scheduled job.
    /// </summary>
    internal class JobStatus
    {
        /// <summary>
        /// Gets or sets the ID of the job - which is null for internal jobs.
        /// </summary>
        [JsonProperty("file_id")]
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the name of the job.
        /// </summary>
        [JsonProperty("file_name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the status of the job.
        /// </summary>
        [JsonProperty("status")]
        public string Status { get; set; }
    }
}
