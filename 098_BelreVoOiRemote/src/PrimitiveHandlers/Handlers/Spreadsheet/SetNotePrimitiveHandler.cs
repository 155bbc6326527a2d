using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.Note.Set primitive.
    /// </summary>
    public class SetNotePrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public SetNotePrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public string Name => "spreadsheet.setNote";

        /// <summary>
        /// Invokes the primitive to set a note
        /// </summary>
        /// <param name="addr">
        /// The range where the note should be placed.
        /// </param>
        /// <param name="options">
        /// Options containing the note text and whether it should duplicated.
        /// </param>
        /// <returns>
        /// A <see cref="SetNoteResult"/> that contains the note as well as if it was newly created for the user.
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException">
        /// Neither the address or options were supplied.
        /// </exception>
        public SetNoteResult Invoke(RangeReferenceAddress addr, SetNoteOptions options)
        {
            // Both arguments are required and are checked in order, so if both are null the error
            // names addr.
            if(addr == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(addr));
            }
            
            if(options == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(options));
            }

            // Whether an existing note is replaced or kept is decided by the spreadsheet handler
            // from the options; the result says whether a new note was created.
            return _spreadsheetHandler.SetNote(addr, options);
        }
    }
}
