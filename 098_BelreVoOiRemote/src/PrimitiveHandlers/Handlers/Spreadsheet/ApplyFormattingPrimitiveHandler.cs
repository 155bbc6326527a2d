using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive handler for applying formatting
    /// </summary>
    /// <seealso cref="IPrimitiveHandler" />
    public class ApplyFormattingPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        /// <inheritdoc />
        public string Name => "spreadsheet.applyFormatting";

        /// <summary>
        /// Initializes a new instance of the <see cref="ApplyFormattingPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">An instance of <see cref="ISpreadsheetHandler"/>.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if <paramref name="spreadsheetHandler"/> is <see langword="null"/>.</exception>
        public ApplyFormattingPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            // Fails fast on a null handler, so Invoke can rely on the field.
            _spreadsheetHandler = spreadsheetHandler ?? throw new System.ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the <see cref="ISpreadsheetHandler.ApplyFormatting"/> method.
        /// </summary>
        /// <param name="formatApplications">An array of <see cref="RangeFormatApplication"/>s.</param>
        /// <returns>A <see cref="RangeFormatApplicationResponse"/> with as many errors as were generated when applying formatting.</returns>
        public RangeFormatApplicationResponse Invoke(RangeFormatApplication[] formatApplications)
        {
            // Any exception is turned into a response, so this command never throws to the client.
            try
            {
                return new RangeFormatApplicationResponse { Errors = _spreadsheetHandler.ApplyFormatting(
                    formatApplications) };
            }
            catch (Exception e)
            {
                // A thrown exception becomes a response with a single error holding only the
                // exception message. Any errors gathered before the throw are not kept.
                return new RangeFormatApplicationResponse
                {
                    Errors = new List<FormattingApplicationError> { new FormattingApplicationError { ErrorMessage = e.Message } }
                };
            }
        }
    }
}
