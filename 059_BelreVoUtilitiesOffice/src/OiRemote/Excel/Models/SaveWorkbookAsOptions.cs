namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for save as operations
    /// </summary>
    public class SaveWorkbookAsOptions : SaveWorkbookOptions
    {
        /// <summary>
        /// File path for 'SaveAs'.
        /// </summary>
        public string? Filename { get; set; } // NOSONAR S3459: Properties are initialized by JSON deserialization
    }
}
