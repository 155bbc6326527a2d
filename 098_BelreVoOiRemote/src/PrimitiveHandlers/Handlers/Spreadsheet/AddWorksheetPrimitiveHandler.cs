using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class AddWorksheetPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.addWorksheet";

        public AddWorksheetPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Adds and activates a worksheet, by defaultl after all other worksheets,
        /// otherwise the given index from the options.
        /// </summary>
        /// <param name="options">Optional parameters for configuring the new worksheet.</param>
        public void Invoke(AddWorksheetOptions options = null)
        {
            // Null options are forwarded as null here rather than replaced with defaults, so the
            // documented after-last placement is applied by the spreadsheet handler.
            _spreadsheetHandler.AddWorksheet(options);
        }
    }
}
