namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the options for the clearFilter operation.
    /// </summary>
    public class ClearFilterOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// Array of column offsets to clear filters from. If not present, all filters will be cleared.
        /// </summary>
        public int[]? ColumnOffsets { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization
    }
}
