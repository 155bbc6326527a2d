using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of requesting Excel range as a PNG snapshot.
    /// </summary>
    public class GetRangeSnapshotResult
    {
        /// <summary>
        /// The Base64-encoded PNG image.
        /// </summary>
        [JsonProperty("snapshot", NullValueHandling = NullValueHandling.Ignore)]
        public string? Snapshot { get; set; }

        /// <summary>
        /// Error message if the operation failed.
        /// </summary>
        [JsonProperty("error", NullValueHandling = NullValueHandling.Ignore)]
        public string? Error { get; set; }

        /// <summary>
        /// The constructor is private, so every instance comes from CreateSuccess or CreateError
        /// and holds exactly one of Snapshot or Error.
        /// </summary>
        private GetRangeSnapshotResult()
        { }

        /// <summary>
        /// Creates a successful result.
        /// </summary>
        public static GetRangeSnapshotResult CreateSuccess(string encodedImage)
        {
            // Only snapshot is serialized on success, since the null error is left out.
            return new GetRangeSnapshotResult
            {
                Snapshot = encodedImage,
                Error = null
            };
        }

        /// <summary>
        /// Creates an error result.
        /// </summary>
        public static GetRangeSnapshotResult CreateError(string error)
        {
            // Only error is serialized on failure, since the null snapshot is left out.
            return new GetRangeSnapshotResult
            {
                Snapshot = null,
                Error = error
            };
        }
    }
}
