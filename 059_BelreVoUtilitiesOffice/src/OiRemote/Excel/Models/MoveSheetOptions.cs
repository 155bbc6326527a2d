namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for the move_sheet operation.
    /// </summary>
    public class MoveSheetOptions // NOSONAR S3459: Properties are initialized by JSON deserialization
    {
        /// <summary>
        /// Name of the workbook containing the sheet to move.
        /// </summary>
        public string? SourceWorkbookName { get; set; } // NOSONAR S3459: Properties are initialized by JSON deserialization

        /// <summary>
        /// Name of the workbook to move the sheet to.
        /// </summary>
        public string? TargetWorkbookName { get; set; } // NOSONAR S3459: Properties are initialized by JSON deserialization

        /// <summary>
        /// Name of the worksheet to move.
        /// </summary>
        public string? WorksheetName { get; set; } // NOSONAR S3459: Properties are initialized by JSON deserialization

        /// <summary>
        /// Whether to select the moved sheet (default: true).
        /// </summary>
        public bool SelectSheet { get; set; } = true;
    }
}
