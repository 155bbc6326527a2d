using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Model class representing a range cell in an Excel workbook.
    /// </summary>
    public class WorkbookRange : RangeReferenceAddress, IWorkbookObject
    {
        /// <summary>
        /// Workbook object type
        /// </summary>
        [JsonProperty("type")]
        public string Type => "Range";

        /// <summary>
        /// Initializes a new instance of the WorkbookRange class
        /// </summary>
        public WorkbookRange()
            : base()
        {

        }

        /// <summary>
        /// Initializes a new instance of the WorkbookRange class
        /// with the specified range
        /// </summary>
        /// <param name="range">The Excel range to convert</param>
        public WorkbookRange(Range range)
            : base(range.SafeGetAddress())
        {

        }
    }
}
