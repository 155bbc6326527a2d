using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes spreadsheet.applicationCalculate. It returns nothing, so the client only learns of a
    /// failure through an exception.
    /// </summary>
    internal class ApplicationCalculatePrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.applicationCalculate";

        /// <summary>
        /// Initializes a new instance of the <see cref="ApplicationCalculatePrimitiveHandler"/>.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public ApplicationCalculatePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new System.ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.ApplicationCalculate"/>.
        /// </summary>
        /// <param name="calculationType">type of calculation.</param>
        /// <exception cref="ParameterValidationException">Thrown if a given parameter is invalid.</exception>
        public void Invoke(string calculationType = null)
        {
             // A null calculation type is allowed and forwarded, and the spreadsheet handler
             // chooses the calculation used in that case.
             _spreadsheetHandler.ApplicationCalculate(calculationType);
        }
    }
}
