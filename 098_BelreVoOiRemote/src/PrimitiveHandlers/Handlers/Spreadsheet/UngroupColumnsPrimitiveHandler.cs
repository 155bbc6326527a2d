using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Registered under spreadsheet.experimental.ungroupColumns, and that exact string is the name
    /// clients must use.
    /// </summary>
    public class UngroupColumnsPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.experimental.ungroupColumns";

        /// <summary>
        /// Initializes a new instance of the <see cref="UngroupColumnsPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public UngroupColumnsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.UngroupColumns"/> method.
        /// </summary>
        /// <param name="range">The address of the range of cells for which the columns will be ungrouped.</param>
        /// <returns><see cref="UngroupColumnsResult"/></returns>
        public UngroupColumnsResult Invoke(RangeReferenceAddress range)
        {
            // The range address is forwarded unchecked, so the spreadsheet handler must deal with
            // a null or invalid address.
            return _spreadsheetHandler.UngroupColumns(range);
        }
    }
}
