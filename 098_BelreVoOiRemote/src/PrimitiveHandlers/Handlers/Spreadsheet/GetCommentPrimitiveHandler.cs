using System;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// The primitive handler for the spreadsheet.Comment.Get primitive.
    /// </summary>
    public class GetCommentPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public GetCommentPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public string Name => "spreadsheet.getComment";

        /// <summary>
        /// Invokes the primitive to get the comment.
        /// </summary>
        /// <param name="addr">
        /// The range the comment is located in.
        /// </param>
        /// <returns>
        /// A <see cref="GetCommentResult"/> containing information about the comment or an error if applicable.
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException">
        /// The address object was null.
        /// </exception>
        public GetCommentResult Invoke(RangeReferenceAddress addr)
        {
            // A null address is rejected here. A missing comment is not an exception; it is
            // reported in the GetCommentResult returned by the spreadsheet handler.
            if(addr == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(addr));
            }

            return _spreadsheetHandler.GetComment(addr);
        }
    }
}
