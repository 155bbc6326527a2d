using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler class for Open Workbook call.
    /// </summary>
    internal class OpenWorkbookPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;
        
        /// <inheritdoc />
        public string Name => "spreadsheet.openWorkbook";

        /// <summary>
        /// Initializes a new instance of the <see cref="OpenWorkbookPrimitiveHandler"/> class.
        /// </summary>
        ///<param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public OpenWorkbookPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.OpenWorkbook"/> method.
        /// </summary>
        /// <param name="filePath">The path to the file.</param>
        /// <param name="options">The options.</param>
        /// <returns>A <see cref="OpenWorkbookResult"/> that represents the opened workbook.</returns>
        /// <exception cref="ParameterValidationException">Thrown if a given parameter is invalid.</exception>
        public OpenWorkbookResult Invoke(
            string filePath,
            OpenWorkbookOptions options = null)
        {
            // The path and options go through unchanged. Checking the path and handling null
            // options are left to the spreadsheet handler.
            return _spreadsheetHandler.OpenWorkbook(
                filePath,
                options);
        }
    }
}
