/*
 * Adds a named object through the spreadsheet handler after checking that both the name and its
 * refers-to text are present. The type and options pass through as given, and options may be null.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    public class AddNamedObjectPrimitiveHandler: IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        
        public string Name { get; } = "spreadsheet.experimental.addNamedObject";

        public AddNamedObjectPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public AddNamedObjectResult Invoke(string name, NamedObjectType nameType, string refersTo, AddNamedObjectOptions options = null)
        {
            // Only null is rejected here, unlike workbook activation, so an empty or whitespace
            // name or refersTo still reaches the handler.
            if (name == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(name));
            }
            if (refersTo == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(refersTo));
            }
            return _spreadsheetHandler.AddNamedObject(name, nameType, refersTo, options);
        }
    }
}
