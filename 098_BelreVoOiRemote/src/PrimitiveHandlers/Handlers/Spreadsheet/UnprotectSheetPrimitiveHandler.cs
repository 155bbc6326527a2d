using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// A <see cref="IPrimitiveHandler"/> for unprotecting a spreadsheet.
    /// </summary>
    public class UnprotectSheetPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.unprotectSheet";

        /// <inheritdoc cref="UnprotectSheetPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetHandler"/> is null</exception>
        public UnprotectSheetPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Unprotects the current sheet if it is protected.
        /// </summary>
        /// <param name="options">
        /// Options for when unprotect the sheet.
        /// </param>
        /// <returns>
        /// <see cref="UnprotectSheetResult"/> containing operation success, whether the sheet is now unprotected, and a result message.
        /// </returns>
        public UnprotectSheetResult Invoke(UnprotectSheetOptions options = null)
        {
            // A null options object is forwarded unchanged. An already unprotected sheet is
            // handled by the spreadsheet handler, and the outcome is reported in the result rather
            // than by an exception.
            return _spreadsheetHandler.UnprotectSheet(options);
        }
    }
}
