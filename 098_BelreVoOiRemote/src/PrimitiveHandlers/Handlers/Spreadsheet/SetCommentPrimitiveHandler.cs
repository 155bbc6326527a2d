using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.Comment.Set primitive.
    /// </summary>
    public class SetCommentPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public SetCommentPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public string Name => "spreadsheet.setComment";

        /// <summary>
        /// Invokes the primitive to set a comment
        /// </summary>
        /// <param name="addr">
        /// The range where the comment should be placed.
        /// </param>
        /// <param name="options">
        /// Options containing the comment text and whether it should duplicated.
        /// </param>
        /// <returns>
        /// A <see cref="SetCommentResult"/> that contains the comment as well as if it was newly created for the user.
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException">
        /// Neither the address or options were supplied.
        /// </exception>
        public SetCommentResult Invoke(RangeReferenceAddress addr, SetCommentOptions options)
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

            // Whether an existing comment is replaced or kept is decided by the spreadsheet
            // handler from the options.
            return _spreadsheetHandler.SetComment(addr, options);
        }
    }
}
