using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// PrimitiveHandler for retrieving the <see cref="IWorkbookObject"/>s of type ListObject on the
    /// current sheet or the sheet at the address of a given <see cref="IWorkbookObject"/>.
    /// </summary>
    internal class GetTablesPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// The command name carries the experimental prefix, so callers address it as
        /// spreadsheet.experimental.getTables.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        
        public string Name => "spreadsheet.experimental.getTables";
        
        public GetTablesPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Retrieves the objects defined by the given address. If no address is given, the current worksheet
        /// is assumed. If an address is defined it will try to grab the Worksheet for the given address.
        /// </summary>
        /// <param name="options">Optional parameters where the GetTablesOptions.Address can be captured;
        /// if null or unset then the sheet returned will use the active sheet.</param>
        /// <returns>A list of IWorkbookObjects of type ListObject.</returns>
        public List<IWorkbookObject> Invoke(GetTablesOptions options = null)
        {
            // Null options are forwarded as null; per the summary above, that case reads tables
            // from the active sheet.
            return _spreadsheetHandler.GetTables(options);
        }
        
    }
}
