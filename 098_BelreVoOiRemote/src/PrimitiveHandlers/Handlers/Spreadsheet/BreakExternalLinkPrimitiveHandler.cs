using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Exposes the spreadsheet.breakExternalLink command. It is one of the few handlers here that
    /// checks its main argument itself.
    /// </summary>
    public class BreakExternalLinkPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.breakExternalLink";

        /// <summary>
        /// Initializes a new instance of the <see cref="BreakExternalLinkPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if the provided <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public BreakExternalLinkPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can use the field freely.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.BreakExternalLink"/> method.
        /// </summary>
        /// <param name="link">The <see cref="ExternalLink"/> to break.</param>
        /// <param name="options">Options.</param>
        /// <returns>The <see cref="BreakExternalLinkResult"/>.</returns>
        public BreakExternalLinkResult Invoke(ExternalLink link, BreakExternalLinkOptions options = null)
        {
            // A null link is rejected here, before the spreadsheet handler is called. A null
            // options object is still passed through unchanged.
            if (link == null)
            {
                throw new ArgumentNullException(nameof(link));
            }

            return _spreadsheetHandler.BreakExternalLink(link, options);
        }
    }
}
