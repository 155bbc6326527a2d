using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler for removing unused named ranges.
    /// </summary>
    public class RemoveUnusedNamedRangesPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Named remote command whose whole behaviour, including what counts as unused, lives in
        /// the spreadsheet handler.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.removeUnusedNamedRanges";

        public RemoveUnusedNamedRangesPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Removes all unused named ranges in one workbook. It checks if each named range is being
        /// used, if the named range is in use, nothing happens, if it's not being used, then it deletes
        /// the named range.
        /// </summary>
        /// <returns> <see cref="RemoveUnusedNamedRangesResult"/> </returns>
        /// <param name="options"> <see cref="RemoveUnusedNamedRangesOptions"/> optional parameters. </param>
        public RemoveUnusedNamedRangesResult Invoke(RemoveUnusedNamedRangesOptions options = null)
        {
            // Options may be null and are forwarded unchanged rather than replaced with defaults.
            return _spreadsheetHandler.RemoveUnusedNamedRanges(options);
        }
    }
}
