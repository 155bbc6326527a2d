/*
 * Mutable result of a formula-hardcoding run, holding a count of hardcoded formulas and per-cell
 * failure messages; the two factories build the success and failure shapes.
 */
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models.Results
{
    public class HardcodeFormulasResult
    {
        public bool Success { get; set; }
        public int FormulasHardcoded { get; set; }
        public string Error { get; set; }
        public Dictionary<string, string> FailedCells { get; set; }

        public HardcodeFormulasResult(bool success, int formulasHardcoded = 0, string error = null, Dictionary<string, string> failedCells = null)
        {
            Success = success;
            FormulasHardcoded = formulasHardcoded;
            Error = error;
            // Keeps FailedCells non-null after construction even when no map is passed.
            FailedCells = failedCells ?? new Dictionary<string, string>();
        }

        public static HardcodeFormulasResult Succeeded(int formulasHardcoded, Dictionary<string, string> failedCells = null) => new HardcodeFormulasResult(success: true, formulasHardcoded: formulasHardcoded, failedCells: failedCells);
        /// <summary>
        /// Failures report zero formulas and an empty FailedCells map.
        /// </summary>
        public static HardcodeFormulasResult Failed(string error) => new HardcodeFormulasResult(success: false, error: error);
    }
}
