using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the options for the freeze_unfreeze operation.
    /// </summary>
    public class FreezeUnfreezePanesOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// Accepts a 1 based integer that is the number of rows to freeze.
        /// </summary>
        public int? Row { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// Accepts a 1 based integer that is the number of columns to freeze.
        /// </summary>
        public int? Column { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// Accepts a worksheet name.
        /// </summary>
        public string? WorksheetName { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization

        /// <summary>
        /// Accepts a workbook name
        /// </summary>
        public string? WorkbookName { get; set; } // NOSONAR S3459: Properties initialized by JSON deserialization
    }
}
