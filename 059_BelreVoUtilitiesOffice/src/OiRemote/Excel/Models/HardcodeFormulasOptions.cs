using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Class that wraps the OiRemote assistance hardcode formulas params.
    /// </summary>
    public class HardcodeFormulasOptions
    {
        /// <summary>
        /// Name of the workbook.
        /// </summary>
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }
        
        /// <summary>
        /// Formulas to be hardcoded based on the regex.
        /// </summary>
        [JsonProperty("formulasToHardCode")]
        public HashSet<string> FormulasToHardcode { get; set; }
        
        /// <summary>
        /// Formulas to not be hardcoded based on the regex.
        /// These will take presedence, even if also included in the formulasToHardcode
        /// </summary>
        [JsonProperty("formulasToNotHardCode")]
        public HashSet<string> FormulasToNotHardcode { get; set; }
    }
}
