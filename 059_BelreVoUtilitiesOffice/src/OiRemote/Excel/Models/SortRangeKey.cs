namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Sort key with order and optional data option for text columns (e.g. to avoid hyphens interpreted as minus).
    /// </summary>
    public class SortRangeKey // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// Address of the key cell (e.g. "A1").
        /// </summary>
        public string? Key { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// Direction of sort for this key (Ascending or Descending).
        /// </summary>
        public SortOrder Order { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// How to treat text in this sort key (Normal = default, TextAsNumbers = e.g. IDs with prefix/suffix).
        /// </summary>
        public SortDataOption? DataOption { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization
    }
}
