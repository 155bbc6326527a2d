using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the filter options for a column in the add filter operation.
    /// </summary>
    public class ColumnFilter // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// The column offset to filter on (0-based).
        /// </summary>
        public int? ColumnOffset { get; set; }

        /// <summary>
        /// Array of values to include in the filter.
        /// </summary>
        public string[]? FilterValues { get; set; }
    }
}
