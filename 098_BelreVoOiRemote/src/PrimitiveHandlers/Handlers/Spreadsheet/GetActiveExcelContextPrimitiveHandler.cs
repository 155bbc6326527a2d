using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes spreadsheet.experimental.getActiveExcelContext, which takes no arguments.
    /// </summary>
    internal class GetActiveExcelContextPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.experimental.getActiveExcelContext";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetActiveExcelContextPrimitiveHandler"/> class.
        /// </summary>
        ///<param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public GetActiveExcelContextPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Returns whatever context the spreadsheet handler reports, without changing it.
        /// </summary>
        public ActiveExcelContext Invoke()
        {
            return _spreadsheetHandler.GetActiveExcelContext();
        }
    }
}
