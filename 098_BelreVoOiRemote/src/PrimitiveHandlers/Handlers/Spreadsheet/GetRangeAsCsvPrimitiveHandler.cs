using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive Handler for retrieving the values within a given range. 
    /// </summary>
    public class GetRangeAsCsvPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// The summary above is shared with the snapshot handler, but this command returns the
        /// range as one CSV string.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getRangeAsCsv";

        public GetRangeAsCsvPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Retrieves the values for the specified <paramref name="address"/>.
        /// </summary>
        /// <returns> values in a CSV represntation </returns>
        /// <param name="address"> Specifies the range to get values. </param>
        public string Invoke(RangeReferenceAddress address, GetRangeAsCsvOptions options = null)
        {
            // Options may be null and are forwarded as null, so any default CSV settings come from
            // the spreadsheet handler.
            return _spreadsheetHandler.GetRangeAsCsv(address, options);
        }


    }
}
