namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the options for the setSheetZoom operation.
    /// </summary>
    public class SetSheetZoomOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// The name of the workbook.
        /// </summary>
        public string? WorkbookName { get; set; }

        /// <summary>
        /// The sheet name to set zoom for (use null for current sheet).
        /// </summary>
        public string? SheetName { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// Whether to select the sheet first.
        /// </summary>
        public bool SelectSheet { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization
    }
}
