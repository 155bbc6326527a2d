namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for deleting a worksheet from a workbook
    /// </summary>
    public class DeleteWorksheetOptions
    {
        /// <summary>
        /// Optional workbook's name. If left unspecified the workbook where action originates will be used.
        /// </summary>
        public string WorkbookName { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether alert messages will be triggered as part of deleting this worksheet. Default value is true.
        /// </summary>
        public bool DisplayAlerts { get; set; } = true;
    }
}
