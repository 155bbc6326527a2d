namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for save operations (save and save_as
    /// </summary>
    public class SaveWorkbookOptions // NOSONAR S3459: Properties are initialized by JSON deserialization
    {
        /// <summary>
        /// The book in Excel to act on.
        /// </summary>
        public string? TargetWorkbookName { get; set; } // NOSONAR S3459: Properties are initialized by JSON deserialization
    }
}
