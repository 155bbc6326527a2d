namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options to add a named object in excel
    /// </summary>
    public abstract class NamedObjectOptionsBase
    {
        /// <summary>
        /// Gets or sets the name of the workbook
        /// </summary>
        public string WorkbookName { get; set; }

        /// <summary>
        /// Gets or sets the scope of the named range
        /// </summary>
        public int Scope { get; set; } = -1;
    }
}
