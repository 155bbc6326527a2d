using System;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for adding a worksheet to a workbook
    /// </summary>
    public class AddWorksheetOptions
    {
        /// <summary>
        /// Optional workbook's name. If left unspecified the workbook where action originates will be used.
        /// </summary>
        public string WorkbookName { get; set; }

        /// <summary>
        /// Gets or sets the name of the worksheet. If left unspecified the new worksheet will be with default name (e.g. Sheet9).
        /// </summary>
        public string WorksheetName { get; set; }

        /// <summary>
        /// Gets or sets the zero based position of the worksheet. If left unspecified the new worksheet will be created in position after last one.
        /// </summary>
        public int? Index { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the worksheet will be activated. Default value is true.
        /// </summary>
        public bool SelectWorksheet { get; set; } = true;
    }
}
