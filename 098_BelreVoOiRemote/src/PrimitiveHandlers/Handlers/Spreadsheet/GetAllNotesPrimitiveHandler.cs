using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Excel.Models.Results;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.GetAllNotes primitive.
    /// </summary>
    public class GetAllNotesPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.getAllNotes";

        /// <inheritdoc cref="GetAllNotesPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetHandler"/> cannot be null.</exception> 
        public GetAllNotesPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the primitive to get the notes on a sheet.
        /// </summary>
        /// <param name="options">The options for getting notes.</param>
        /// <returns>
        /// A <see cref="GetNoteResult"/> containing information about the note(s) or an error if applicable.
        /// </returns>
        public GetNoteResult Invoke(GetAllNoteOptions options = null)
        {
            // A null options object is forwarded unchanged; notes for the whole sheet come back in
            // one GetNoteResult rather than a list.
            return _spreadsheetHandler.GetAllNotes(options);
        }
    }
}
