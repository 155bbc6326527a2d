using System.Collections.Generic;
using System.Xml.Serialization;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Input to set Row, Col, NumberFormat and Formula for each cell in <see cref="IExcelController.InsertToRange(List&lt;FormulaCell&gt;, InsertToRangeOptions)"/>.
    /// </summary>
    public sealed class FormulaCell
    {
        /// <summary>
        /// Row number of the formula cell.
        /// </summary>
        public int Row { get; set; }
        /// <summary>
        /// Column number of the formula cell.
        /// </summary>
        public int Col { get; set; }
        /// <summary>
        /// The number format style to be applied to the formula cell. If left default, then the currently applied style will be used.
        /// </summary>
        public string NumberFormat { get; set; } = "";
        /// <summary>
        /// The formula to be applied to the formula cell.
        /// </summary>
        public string Formula { get; set; }
    }
}
