using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Result of removeUnusedNamedRanges — deletes workbook names that are not referenced by any formula.
    /// </summary>
    public class RemoveUnusedNamedRangesResult
    {
        /// <summary>
        /// Gets whether the command completed without error.
        /// </summary>
        [JsonProperty(PropertyName = "success")]
        public bool Success { get; }

        /// <summary>
        /// Gets the error message if Success is false.
        /// </summary>
        [JsonProperty(PropertyName = "error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; }

        /// <summary>
        /// Gets the total count of names enumerated in the workbook before cleanup.
        /// </summary>
        [JsonProperty(PropertyName = "totalScanned")]
        public int TotalScanned { get; }

        /// <summary>
        /// Gets the count of names that were deleted.
        /// </summary>
        [JsonProperty(PropertyName = "removed")]
        public int Removed { get; }

        /// <summary>
        /// Gets the count of named ranges preserved because they are referred to by a print area.
        /// </summary>
        [JsonProperty(PropertyName = "preservedPrintAreas")]
        public int PreservedPrintAreas { get; }

        /// <summary>
        /// Gets the count of names preserved by the PreservePrefixes allowlist.
        /// </summary>
        [JsonProperty(PropertyName = "preservedReserved")]
        public int PreservedReserved { get; }

        /// <summary>
        /// Gets the count of names preserved because at least one workbook formula references them.
        /// </summary>
        [JsonProperty(PropertyName = "preservedInUse")]
        public int PreservedInUse { get; }

        /// <summary>
        /// Gets the bare names (no workbook prefix) of names that were deleted.
        /// </summary>
        [JsonProperty(PropertyName = "removedNames", NullValueHandling = NullValueHandling.Ignore)]
        public string[] RemovedNames { get; }

        /// <summary>
        /// The constructor is private, so results come only from Succeeded or Failed. This keeps
        /// success paired with a null error and failure paired with zeroed counts.
        /// </summary>
        private RemoveUnusedNamedRangesResult(
            bool success,
            string error,
            int totalScanned,
            int removed,
            int preservedPrintAreas,
            int preservedReserved,
            int preservedInUse,
            string[] removedNames)
        {
            Success = success;
            Error = error;
            TotalScanned = totalScanned;
            Removed = removed;
            PreservedPrintAreas = preservedPrintAreas;
            PreservedReserved = preservedReserved;
            PreservedInUse = preservedInUse;
            RemovedNames = removedNames;
        }

        /// <summary>
        /// Creates a successful result.
        /// </summary>
        public static RemoveUnusedNamedRangesResult Succeeded(
            int totalScanned,
            int removed,
            int preservedPrintAreas,
            int preservedReserved,
            int preservedInUse,
            string[] removedNames)
        {
            // The counts are stored exactly as given, without checking that they add up to
            // totalScanned.
            return new RemoveUnusedNamedRangesResult(
                success: true,
                error: null,
                totalScanned: totalScanned,
                removed: removed,
                preservedPrintAreas: preservedPrintAreas,
                preservedReserved: preservedReserved,
                preservedInUse: preservedInUse,
                removedNames: removedNames);
        }

        /// <summary>
        /// Creates a failed result.
        /// </summary>
        public static RemoveUnusedNamedRangesResult Failed(string error)
        {
            // A failure reports zero for every count. removedNames is null, so the ignore setting
            // drops that key from the JSON.
            return new RemoveUnusedNamedRangesResult(
                success: false,
                error: error,
                totalScanned: 0,
                removed: 0,
                preservedPrintAreas: 0,
                preservedReserved: 0,
                preservedInUse: 0,
                removedNames: null);
        }
    }
}
