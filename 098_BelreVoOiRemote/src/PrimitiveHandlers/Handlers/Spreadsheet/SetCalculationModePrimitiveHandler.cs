/*
 * Turns a calculation mode given as text into the CalculationMode enum and applies it through the
 * spreadsheet handler; text that does not parse yields a failure result rather than an exception.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class SetCalculationModePrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.setCalculationMode";

        public SetCalculationModePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public SetCalculationModeResult Invoke(string calculationMode)
        {
            // Parsing ignores case, so any casing of a member name matches; Enum.TryParse also
            // accepts numeric strings such as "5", even when that number is not a defined member.
            if (!Enum.TryParse(calculationMode, ignoreCase: true, out CalculationMode modeEnum))
            {
                // A null, empty or unmatched string ends here without calling the handler.
                return new SetCalculationModeResult($"Invalid calculation mode: {calculationMode}");
            }

            return _spreadsheetHandler.SetCalculationMode(modeEnum);
        }
    }
}
