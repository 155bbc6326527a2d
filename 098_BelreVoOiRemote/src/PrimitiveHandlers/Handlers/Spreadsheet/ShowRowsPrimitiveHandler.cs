using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Registered under spreadsheet.experimental.showRows, and that exact string is the name
    /// clients must use.
    /// </summary>
    public class ShowRowsPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.experimental.showRows";

        /// <summary>
        /// Initializes a new instance of the <see cref="ShowRowsPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public ShowRowsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.ShowRows"/> method.
        /// </summary>
        /// <param name="range">The address of the range of cells for which the rows will be revealed.</param>
        /// <returns><see cref="ShowRowsResult"/></returns>
        public ShowRowsResult Invoke(RangeReferenceAddress range)
        {
            // The range address is forwarded unchecked, so the spreadsheet handler must deal with
            // a null or invalid address.
            return _spreadsheetHandler.ShowRows(range);
        }
    }
}
