using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// A <see cref="IPrimitiveHandler"/> for protecting a spreadsheet
    /// </summary>
    public class ProtectSheetPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.protectSheet";

        /// <inheritdoc cref="ProtectSheetPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetHandler"/> is null</exception>
        public ProtectSheetPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Protects the current sheet if it is not already protected.
        /// </summary>
        /// <param name="options">
        /// Options for when protect the sheet.
        /// </param>
        /// <returns>
        /// <see cref="ProtectSheetResult"/> containing operation success, whether the sheet is now protected, and a result message.
        /// </returns>
        public ProtectSheetResult Invoke(ProtectSheetOptions options = null)
        {
            // A null options object is forwarded unchanged. Whether an already protected sheet is
            // reported as success or failure is decided by the spreadsheet handler, and the result
            // carries the outcome rather than an exception.
            return _spreadsheetHandler.ProtectSheet(options);
        }
    }
}
