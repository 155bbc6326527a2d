namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for activating a worksheet in a workbook
    /// </summary>
    public class ActivateWorksheetOptions
    {
        /// <summary>
        /// Optional workbook's name. If left unspecified the workbook where action originates will be used.
        /// </summary>
        public string WorkbookName { get; set; }
    }
}
