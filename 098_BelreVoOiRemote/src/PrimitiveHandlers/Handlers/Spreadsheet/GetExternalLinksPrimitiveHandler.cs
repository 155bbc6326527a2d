using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes the spreadsheet.getExternalLinks command. It returns the array exactly as the
    /// spreadsheet handler produces it.
    /// </summary>
    public class GetExternalLinksPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.getExternalLinks";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetExternalLinksPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public GetExternalLinksPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so the field is always set.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.GetExternalLinks"/> method.
        /// </summary>
        /// <param name="options">Options.</param>
        /// <returns>The external links.</returns>
        public ExternalLink[] Invoke(GetExternalLinkOptions options = null)
        {
            // Null options are forwarded without a default. Whether an empty array or null comes
            // back is up to the spreadsheet handler.
            return _spreadsheetHandler.GetExternalLinks(options);
        }
    }
}
