using System;
using System.Collections.Generic;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.Note.Delete primitive.
    /// </summary>
    public class DeleteNotePrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public DeleteNotePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public string Name => "spreadsheet.deleteNote";

        /// <summary>
        /// Invokes the primitive to delete a note.
        /// </summary>
        /// <param name="addresses">
        /// The address or addresses to delete the note.
        /// </param>
        /// <returns>
        /// A <see cref="DeleteNoteResult"/> containing information about the note that was deleted or an error message if applicable
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException">
        /// the address parameter was null.
        /// </exception>
        public List<DeleteNoteResult> Invoke(List<RangeReferenceAddress> addresses)
        {
            if(addresses == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(addresses));
            }

            // One result is returned per address, in input order, so callers can match results to
            // addresses by position.
            var deleteResults = new List<DeleteNoteResult>();

            // An empty list still returns exactly one successful result, never an empty list, so
            // callers always get at least one entry.
            if(addresses.Count == 0)
            {
                // Empty activeCell result if no address provided
                deleteResults.Add(new DeleteNoteResult(true, null));
                return deleteResults;
            }

            foreach(var address in addresses)
            {
                // Each address is handled on its own; one failure is recorded in its result and
                // does not stop the remaining deletes.
                deleteResults.Add(_spreadsheetHandler.DeleteNote(address));
            }

            return deleteResults;
        }
    }
}
