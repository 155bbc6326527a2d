using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive handler that enables Circular Dependency detection for the workbook
    /// </summary>
    /// <seealso cref="IPrimitiveHandler" />
    internal class GetCircularReferencesPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.getCircularReferences";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetCircularReferencesPrimitiveHandler"/> class.
        /// </summary>
        ///<param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public GetCircularReferencesPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new System.ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the  <see cref="ISpreadsheetHandler.GetCircularReferences"/> method.
        /// </summary>
        /// <param name="options">The options.</param>
        /// <returns>A <see cref="GetCircularReferencesResult"/>.</returns>
        public GetCircularReferencesResult Invoke(GetCircularReferencesOptions options = null)
        {
            // Null options are forwarded as they are, with no default substituted in this class.
            return _spreadsheetHandler.GetCircularReferences(options);
        }
    }
}
