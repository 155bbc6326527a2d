using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes spreadsheet.saveWorkbookAs, as a separate command from spreadsheet.saveWorkbook.
    /// </summary>
    public class SaveWorkbookAsPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.saveWorkbookAs";

        /// <summary>
        /// Initializes a new instance of the <see cref="SaveWorkbookAsPrimitiveHandler"/> class.
        /// </summary>
        ///<param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public SaveWorkbookAsPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Null options are forwarded as they are, and no default is built in this class.
        /// </summary>
        public SaveWorkbookResult Invoke(SaveWorkbookAsOptions options = null)
        {
            return _spreadsheetHandler.SaveWorkbookAs(options);
        }
    }
}
