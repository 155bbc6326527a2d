using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive handler that enables getting the hidden rows/columns/worksheets in the workbook
    /// </summary>
    /// <seealso cref="IPrimitiveHandler" />
    internal class GetHiddenContentPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.getHiddenContent";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetHiddenContentPrimitiveHandler"/> class.
        /// </summary>
        ///<param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public GetHiddenContentPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new System.ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.GetHiddenContent"/> method.
        /// </summary>
        /// <param name="options">The options.</param>
        /// <returns>A <see cref="GetHiddenContentResult"/>.</returns>
        /// <exception cref="ParameterValidationException">Thrown if a given parameter is invalid.</exception>
        public GetHiddenContentResult Invoke(GetHiddenContentOptions options = null)
        {
            // Null options are passed through, and any parameter validation happens in the
            // spreadsheet handler.
            return _spreadsheetHandler.GetHiddenContent(options);
        }
    }
}
