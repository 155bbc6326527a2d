namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for renaming a worksheet
    /// </summary>
    public class RenameWorksheetOptions
    {
        /// <summary>
        /// Optional workbook's name. If left unspecified the workbook where action originates will be used.
        /// </summary>
        public string WorkbookName { get; set; }
    }
}
