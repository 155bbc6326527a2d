using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Registered under spreadsheet.experimental.ungroupRows, and that exact string is the name
    /// clients must use.
    /// </summary>
    public class UngroupRowsPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.experimental.ungroupRows";

        /// <summary>
        /// Initializes a new instance of the <see cref="UngroupRowsPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public UngroupRowsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.UngroupRows"/> method.
        /// </summary>
        /// <param name="range">The address of the range of cells for which the rows will be ungrouped.</param>
        /// <returns><see cref="UngroupRowsResult"/></returns>
        public UngroupRowsResult Invoke(RangeReferenceAddress range)
        {
            // The range address is forwarded unchecked, so the spreadsheet handler must deal with
            // a null or invalid address.
            return _spreadsheetHandler.UngroupRows(range);
        }
    }
}
