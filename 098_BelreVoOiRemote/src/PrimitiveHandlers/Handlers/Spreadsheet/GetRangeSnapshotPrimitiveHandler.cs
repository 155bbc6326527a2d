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
    public class GetRangeSnapshotPrimitiveHandler: IPrimitiveHandler
    {
        /// <summary>
        /// Set once in the constructor and never null, because the constructor throws on a missing
        /// handler.
        /// </summary>
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.getRangeSnapshot";

        public GetRangeSnapshotPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Retrieves the values for the specified <paramref name="address"/>.
        /// </summary>
        /// <returns> value(s) from the range </returns>
        /// <param name="address"> Specifies the range to get values. </param>
        public GetRangeSnapshotResult Invoke(RangeReferenceAddress address)
        {
            // The address is not checked here, so a null or malformed address is reported by the
            // spreadsheet handler, not by this command.
            return _spreadsheetHandler.GetRangeSnapshot(address);
        }


    }
}
