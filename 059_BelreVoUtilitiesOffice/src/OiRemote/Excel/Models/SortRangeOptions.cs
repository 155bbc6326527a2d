namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the options for the sortRange operation.
    /// </summary>
    public class SortRangeOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// Whether the range has a header
        /// </summary>
        public SortHeader Header { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// Whether the sort is case sensitive.
        /// </summary>
        public bool MatchCase { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// The orientation of the sort.
        /// </summary>
        public SortOrientation Orientation { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// The sort method to use.
        /// </summary>
        public SortMethod SortMethod { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization
    }
}
