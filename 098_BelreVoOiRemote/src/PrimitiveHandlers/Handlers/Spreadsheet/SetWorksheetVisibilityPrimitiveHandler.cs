/*
 * Handles the spreadsheet.setWorksheetVisibility primitive by handing the requested visibility, an
 * optional worksheet name and optional options to the spreadsheet handler and returning its result
 * unchanged.
 */
using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class SetWorksheetVisibilityPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.setWorksheetVisibility";

        public SetWorksheetVisibilityPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// worksheetName is null when omitted; which sheet that targets is decided by the handler,
        /// not here.
        /// </summary>
        public SetWorksheetVisibilityResult Invoke(WorksheetVisibility visibility, string worksheetName = null, SetWorksheetVisibilityOptions options = null)
        {
            return _spreadsheetHandler.SetWorksheetVisibility(visibility, worksheetName, options);
        }
    }
}
