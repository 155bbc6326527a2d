using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler class to clear document (core and extended) properties.
    /// </summary>
    internal class ClearDocumentPropertiesPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.clearDocumentProperties";

        /// <summary>
        /// Initializes a new instance of the <see cref="ClearDocumentPropertiesPrimitiveHandler"/> class.
        /// </summary>
        ///<param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public ClearDocumentPropertiesPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the clear document properties call.
        /// </summary>
        /// <param name="propertyTypes">The property types that should be cleared.</param>
        /// <param name="options">The options for clearing document properties.</param>
        /// <returns>A <see cref="ClearDocumentPropertiesResult"/> that represents the clear document properties result.</returns>
        /// <exception cref="ParameterValidationException">Thrown if a given parameter is invalid.</exception>
        public ClearDocumentPropertiesResult Invoke(
            string[] propertyTypes,
            ClearDocumentPropertiesOptions options = null)
        {
            // The property types array is not checked here, so a null or empty array is passed on
            // as it is for the spreadsheet handler to deal with.
            return _spreadsheetHandler.ClearDocumentProperties(
                propertyTypes,
                options);
        }
    }
}
