using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Pass formula in a set of Row Number and Column Number.
    /// Row and Column is relative to DestinationCell value which you gave in OutputData
    /// i.e. if you would like to have the first cell C3 to be filled, and that is what you passed as DestinationCell, then to give the formula to C3, you pass Row and Column as 1 and 1
    /// </summary>
    public class OutputFormula
    {
        /// <summary>
        /// must be > 0
        /// </summary>
        public int Row { get; set; }

        /// <summary>
        /// Must be > 0
        /// </summary>
        public int Col { get; set; }

        /// <summary>
        /// "=cell(rowno;colno)..." etc. any valid Excel formulas
        /// </summary>
        public string Formula { get; set; }

        /// <summary>
        /// any set of characters to put a valid NumberFormat in Excel
        /// </summary>
        public string NumberFormat { get; set; }
    }
}
