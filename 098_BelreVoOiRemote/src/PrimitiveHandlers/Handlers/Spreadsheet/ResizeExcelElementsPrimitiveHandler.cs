using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// PrimitiveHandler for resizing Excel Elements in a given <see cref="IList<ResizeElementInput>"/>.
    /// </summary>
    public class ResizeExcelElementsPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Assigned once; the constructor guarantees it is never null.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.resizeExcelElements";

        public ResizeExcelElementsPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Resizes the given elements related to the <see cref="ResizeElementInput"/>.
        /// </summary>
        /// <param name="data">A list of element, size, and optional address for which element and size to be resized.</param>
        /// <returns><see cref="ResizeExcelElementsResult"/></returns>
        public ResizeExcelElementsResult Invoke(IList<ResizeElementInput> data)
        {
            // The spreadsheet handler returns only a flag, so it is wrapped here into a result
            // object; a null or empty data list is not rejected before the call.
            return new ResizeExcelElementsResult{Success = _spreadsheetHandler.ResizeExcelElements(data)};
        }
    }
}
