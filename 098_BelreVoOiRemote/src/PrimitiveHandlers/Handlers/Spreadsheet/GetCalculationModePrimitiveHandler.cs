using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive for getting the Calculation mode.
    /// </summary>
    internal class GetCalculationModePrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Internal class, so it is only constructed from inside this assembly.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getCalculationMode";

        public GetCalculationModePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Gets the current calculation mode.
        /// </summary>
        /// <returns><see cref="string"/> Calculation Mode type (Automatic/Manual/SemiAutomatic)</returns>
        public string Invoke()
        {
            // The result is a plain string rather than an enum, so callers compare against names
            // such as Automatic, Manual or SemiAutomatic.
            return _spreadsheetHandler.GetCalculationMode();
        }
    }
}
