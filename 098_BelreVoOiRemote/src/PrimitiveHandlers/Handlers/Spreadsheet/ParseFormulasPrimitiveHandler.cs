/*
 * Backs the spreadsheet.parseFormulas primitive, passing a range address and a parsing level to
 * the spreadsheet handler and returning its list of parsed formulas unchanged.
 */
using System;
using System.Collections.Generic;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    internal class ParseFormulasPrimitiveHandler : IPrimitiveHandler
    {
        private readonly ISpreadsheetHandler _spreadsheetHandler;

        public string Name => "spreadsheet.parseFormulas";

        public ParseFormulasPrimitiveHandler(ISpreadsheetHandler spreadsheetHandler)
        {
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// When parsingLevel is omitted it is default(ParsingLevel), the enum value whose
        /// underlying number is zero, and that is what the handler receives.
        /// </summary>
        public List<ParsedFormula> Invoke(RangeReferenceAddress address, ParsingLevel parsingLevel = default(ParsingLevel))
        {
            return _spreadsheetHandler.ParseFormulas(address, parsingLevel);
        }
    }
}
