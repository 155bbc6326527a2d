/*
 * Removes a named object through the spreadsheet handler after making sure a name was supplied,
 * and returns the handler's RemoveNamedObjectResult unchanged.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class RemoveNamedObjectPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.experimental.removeNamedObject";

        public RemoveNamedObjectPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public RemoveNamedObjectResult Invoke(string name, RemoveNamedObjectOptions options = null)
        {
            // Only null triggers ArgumentNullPrimitiveException here. An empty or whitespace name
            // still goes to the handler, and null options are passed on as they are.
            if (name == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(name));
            }
            return _spreadsheetHandler.RemoveNamedObject(name, options);
        }
    }
}
