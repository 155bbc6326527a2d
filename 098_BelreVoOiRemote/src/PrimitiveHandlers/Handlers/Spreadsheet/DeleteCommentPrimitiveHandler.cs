using System;
using System.Collections.Generic;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.Comment.Delete primitive.
    /// </summary>
    public class DeleteCommentPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public DeleteCommentPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public string Name => "spreadsheet.deleteComment";

        /// <summary>
        /// Invokes the primitive to delete a comment.
        /// </summary>
        /// <param name="addresses">
        /// one or multiple addresses to delete the comment.
        /// </param>
        /// <returns>
        /// A <see cref="DeleteCommentResult"/> containing information about the comment that was deleted or an error message if applicable
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException">
        /// the address parameter was null.
        /// </exception>
        public List<DeleteCommentResult> Invoke(List<RangeReferenceAddress> addresses)
        {
            if(addresses == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(addresses));
            }

            // One result is returned per address, in input order, so results line up with the
            // addresses by position.
            var deleteResults = new List<DeleteCommentResult>();

            // An empty list still returns exactly one default-constructed result, so callers
            // always get at least one entry. Unlike the note handler, no success flag is set
            // explicitly here.
            if(addresses.Count == 0)
            {
                // Empty activeCell result if no address provided
                deleteResults.Add(new DeleteCommentResult());
                return deleteResults;
            }

            foreach(var address in addresses)
            {
                // Each address is handled on its own; one failure is recorded in its result and
                // the loop continues.
                deleteResults.Add(_spreadsheetHandler.DeleteComment(address));
            }

            return deleteResults;
        }
    }
}
