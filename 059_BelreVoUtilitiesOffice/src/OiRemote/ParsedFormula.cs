using BelreVo.Utilities.Office.Excel;
using System.Collections.Generic;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.Excel.Exceptions;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote
{
    using Excel = Microsoft.Office.Interop.Excel;
    /// <summary>
    /// A model for a cell with a value and/or a formula, split into <see cref="ExcelFormulaToken"/>s.
    /// </summary>
    public class ParsedFormula
    {
        /// <summary>
        /// The address of a cell.
        /// </summary>
        public string Address { get; set; }

        /// <summary>
        /// The original formula.
        /// </summary>
        public string Formula { get; set; } 
        
        /// <summary>
        /// The formula tokens for this formula.
        /// </summary>
        public List<ExcelFormulaRangeToken> FormulaTokens { get; set; }
    }
}
