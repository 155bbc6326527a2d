using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler class to retrieve document (core and extended) properties.
    /// </summary>
    internal class GetDocumentPropertiesPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.getDocumentProperties";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetDocumentPropertiesPrimitiveHandler"/> class.
        /// </summary>
        ///<param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public GetDocumentPropertiesPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the Get Document Properties call.
        /// </summary>
        /// <param name="options">The options for getting document properties.</param>
        /// <returns>A <see cref="GetDocumentPropertiesResult"/> that represents the Get Document Properties.</returns>
        /// <exception cref="ParameterValidationException">Thrown if a given parameter is invalid.</exception>
        public GetDocumentPropertiesResult Invoke(
            GetDocumentPropertiesOptions options = null)
        {
            // Null options are forwarded without a default, so the spreadsheet handler decides
            // which properties are returned.
            return _spreadsheetHandler.GetDocumentProperties(
                options);
        }
    }
}
