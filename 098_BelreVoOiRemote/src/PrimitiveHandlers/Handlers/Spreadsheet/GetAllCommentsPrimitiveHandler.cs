using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.GetAllComments primitive.
    /// </summary>
    public class GetAllCommentsPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.getAllComments";

        /// <inheritdoc cref="GetAllCommentsPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetHandler"/> cannot be null.</exception> 
        public GetAllCommentsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Invokes the primitive to get the comments on a sheet.
        /// </summary>
        /// <param name="options">The options for getting comments.</param>
        /// <returns>
        /// A <see cref="GetCommentResult"/> containing information about the comment(s) or an error if applicable.
        /// </returns>
        public GetCommentResult Invoke(GetAllCommentOptions options = null)
        {
            // A null options object is forwarded unchanged; comments for the sheet come back in
            // one GetCommentResult rather than a list.
            return _spreadsheetHandler.GetAllComments(options);
        }
    }
}
