using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Origin option added when inserting cells in a worksheet
    /// </summary>
    public enum InsertRangeCopyOriginOption
    {
        /// <summary>
        /// Which neighbour the inserted cells copy their formatting from.
        /// </summary>
        LeftOrAbove,
        RightOrBelow
    }

    /// <summary>
    /// A generic action that can be used for a variety of worksheet/workbook operations
    /// </summary>
    public partial class ChartOperationResult
    {
        /// <summary>
        /// The number of edits made during the operation
        /// </summary>
        public int EditCount { get; set; } = 0;
    }

    /// <summary>
    /// Selects charts by name; names that cannot be found are reported, not silently dropped.
    /// </summary>
    public partial class GetChartsOptions
    {
        /// <summary>
        /// Define the reference charts to target
        /// </summary>
        public IEnumerable<string> ChartNames { get; set; }
    }
}
