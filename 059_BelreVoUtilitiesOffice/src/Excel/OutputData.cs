using Newtonsoft.Json;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Pass a list of OutputFormula to set their formula and number format
    /// </summary>
    public class OutputData
    {
        /// <summary>
        /// The actual formula to write
        /// </summary>
        public List<OutputFormula> Output { get; set; }

        /// <summary>
        /// Calculate the formula after writing into the cell
        /// </summary>
        public bool Refresh { get; set; }

        /// <summary>
        /// Destination cell where you want to actually put the formulas. Make sure the other cells that are part of the associated data placement output are empty
        /// See <see cref="OutputFormula"/> 
        /// </summary>
        public string DestinationCell { get; set; }

        /// <summary>
        /// Defaults to true
        /// If true, selects the range/cell after the output is put
        /// </summary>
        public bool SelectRange { get; set; } = true;

        /// <summary>
        /// Defaults to true
        /// If true, Apply formulas >> will check data issue potentials, and will give a a warning if the user wants
        /// Don't offer a checkbox for user to change this, any individual doing this will cause inconsistencies in data fill
        /// Defaults to true
        /// </summary>
        public bool DisplayAlerts { get; set; } = true;
    }
}
