namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for getting Excel tables.
    /// </summary>
    public class GetTablesOptions
    {
        /// <summary>
        /// Name of the workbook that owns the tables, or null to use the active workbook.
        /// </summary>
        public string? WorkbookName { get; set; }
    }
}
