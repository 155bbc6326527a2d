using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.Note.Get primitive.
    /// </summary>
    public class GetNotePrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public GetNotePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public string Name => "spreadsheet.getNote";

        /// <summary>
        /// Invokes the primitive to get the note.
        /// </summary>
        /// <param name="addr">
        /// The range the note is located in.
        /// </param>
        /// <returns>
        /// A <see cref="GetNoteResult"/> containing information about the note or an error if applicable.
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException">
        /// The address object was null.
        /// </exception>
        public GetNoteResult Invoke(RangeReferenceAddress addr)
        {
            // A null address is rejected here. A missing note is not an exception; it is reported
            // in the GetNoteResult returned by the spreadsheet handler.
            if(addr == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(addr));
            }

            return _spreadsheetHandler.GetNote(addr);
        }
    }
}
