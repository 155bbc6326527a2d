using BelreVo.Utilities.Office.Excel;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Represents an <see cref="ExcelFormulaToken"/> within a <see cref="RangeInfo"/>.
    /// Supports information about multiple cells in the event the token is a range.
    /// </summary>
    public class ExcelFormulaRangeToken : ExcelFormulaToken
    {
        /// <summary>
        /// The cell values in the event the token's type was a range.
        /// </summary>
        public List<RangeInfo> CellValues { get; set; }

        /// <summary>
        /// The base constructor takes only the value, type and subtype, so Level and Tag are copied
        /// afterwards; CellValues starts null.
        /// </summary>
        internal ExcelFormulaRangeToken(ExcelFormulaToken token) : base(token.Value, token.Type, token.Subtype)
        {
            Level = token.Level;
            Tag = token.Tag;
        }
    }
}
