namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the options for the addFilter operation.
    /// </summary>
    public class AddFilterOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// Array of column filter options.
        /// </summary>
        public ColumnFilter[] Filters { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization
    }
}
