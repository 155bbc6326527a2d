/*
 * Serves the spreadsheet.copyWorksheet primitive by turning an optional location string into a
 * WorksheetLocation and handing it, with the sheet name, to the injected spreadsheet handler,
 * whose result is returned unchanged.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class CopyWorksheetPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name { get; } = "spreadsheet.copyWorksheet";

        public CopyWorksheetPrimitiveHandler(
            ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        public CopyWorksheetResult Invoke(string sheetName = null, string location = null)
        {
            // A null or empty location copies the sheet right after the original, as CopyWorksheet does.
            var loc = WorksheetLocation.After;
            if (!string.IsNullOrEmpty(location))
            {
                // Parsing ignores case, so "after" and "AFTER" both give WorksheetLocation.After.
                if (!Enum.TryParse(location, true, out WorksheetLocation parsedLocation))
                {
                    // An unknown location yields an error result instead of an exception, and the
                    // handler is not called.
                    return new CopyWorksheetResult("Invalid worksheet location: " + location);
                }

                loc = parsedLocation;
            }

            // sheetName is passed through as given, including null.
            return _spreadsheetHandler.CopyWorksheet(sheetName, loc);
        }
    }
}
