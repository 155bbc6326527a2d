/*
 * Exposes data-table creation as the primitive spreadsheet.createDataTable, passing the options to
 * the spreadsheet handler and returning its success response. The handler dependency is required
 * at construction, but null options are not rejected here and reach the spreadsheet handler as
 * given.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class CreateDataTablePrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name
        {
            get
            {
                return "spreadsheet.createDataTable";
            }
        }

        public CreateDataTablePrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public SimpleSuccessResponse Invoke(CreateDataTableOptions options)
        {
            return _spreadsheetHandler.CreateDataTable(options);
        }
    }
}
