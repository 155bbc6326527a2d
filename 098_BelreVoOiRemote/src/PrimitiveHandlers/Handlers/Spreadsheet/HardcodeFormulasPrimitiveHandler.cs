using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler class for Hardcode Formulas call.
    /// </summary>
    internal class HardcodeFormulasPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.hardcodeFormulas";

        /// <summary>
        /// Initializes a new instance of the <see cref="HardcodeFormulasPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public HardcodeFormulasPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.HardcodeFormulas"/> method.
        /// </summary>
        /// <param name="options">The options.</param>
        /// <returns>A <see cref="HardcodeFormulasResult"/> that represents the hardcoded formulas.</returns>
        public HardcodeFormulasResult Invoke(HardcodeFormulasOptions options = null)
        {
            // Null options are forwarded as they are, so the spreadsheet handler decides which
            // formulas are replaced by their values.
            return _spreadsheetHandler.HardcodeFormulas(options);
        }
    }
}
