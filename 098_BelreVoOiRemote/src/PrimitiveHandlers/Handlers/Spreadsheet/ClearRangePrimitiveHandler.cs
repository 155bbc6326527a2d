using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes spreadsheet.experimental.clearRange. The name carries the experimental prefix, so
    /// clients must send that exact string.
    /// </summary>
    public class ClearRangePrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.experimental.clearRange";

        /// <summary>
        /// Initializes a new instance of the <see cref="ClearRangePrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public ClearRangePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.ClearRange"/> method.
        /// </summary>
        /// <param name="range">The range to clear</param>
        /// <param name="options">options</param>
        /// <returns><see cref="SimpleSuccessResponse"/></returns>
        public SimpleSuccessResponse Invoke(RangeReferenceAddress range, ClearRangeOptions options = null)
        {
            // The spreadsheet handler never receives null options from this class, because default
            // ClearRangeOptions are substituted when none are given.
            options = options ?? new ClearRangeOptions();
            return _spreadsheetHandler.ClearRange(range, options);
        }
    }
}
