/*
 * Scans a block of spreadsheet cells for error values and turns each hit into a record of its
 * address, formula and error text. ScanChunkForErrors reads the block's values at once, normalizes
 * them, and walks every position; for each error it has BuildCellErrorInfo build a record. String
 * matches go to the second list and all other errors to the first. IsErrorValue decides what
 * counts: an integer found in ExcelErrorCodes, or a string contained in the caller's filter set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    ///     The Spreadsheet handler.
    /// </summary>
    public partial class SpreadsheetHandler: ISpreadsheetHandler
    {
        #region Methods

        private (List<CellErrorInfo> MultiCellInfo, List<CellErrorInfo> GenericCellInfo) ScanChunkForErrors(Range chunkRange,
                                                                                                ExcelApplication excelApp,
                                                                                                bool isDynamicArrayAware,
                                                                                                HashSet<string> otherErrorFilter)
        {
            var multiCellErrors = new List<CellErrorInfo>();
            var genericCellErrors = new List<CellErrorInfo>();

            // Value2 yields the values of the whole range from a single call; null means there is
            // nothing to scan, so both lists come back empty.
            var chunkValues = chunkRange.Value2;

            if (chunkValues == null)
            {
                return (multiCellErrors, genericCellErrors);
            }

            var normalizedChunk = NormalizeChunkValues(chunkValues);

            // Bounds are read from the normalized array rather than assumed, so the loops work
            // whether its indexes start at zero or one.
            var lowerRow = normalizedChunk.GetLowerBound(0);
            var upperRow = normalizedChunk.GetUpperBound(0);
            var lowerCol = normalizedChunk.GetLowerBound(1);
            var upperCol = normalizedChunk.GetUpperBound(1);

            for (var r = lowerRow; r <= upperRow; r++)
            {
                for (var c = lowerCol; c <= upperCol; c++)
                {
                    var cellValue = normalizedChunk[r, c];

                    if (!IsErrorValue(cellValue, otherErrorFilter))
                    {
                        continue;
                    }

                    // Cells is indexed from 1 relative to the chunk, so array indexes are shifted
                    // by the lower bounds; with lower bounds of 0, element [2,1] maps to
                    // Cells[3,2], and with lower bounds of 1, [3,2] maps to Cells[3,2].
                    var cell = (Range)chunkRange.Cells[((r - lowerRow) + 1), (c - lowerCol) +  1];

                    var cellErrorInfo = this.BuildCellErrorInfo(cell, cellValue, excelApp, isDynamicArrayAware);

                    // A string reaches this point only by matching the filter; any other value
                    // here is an integer error code.
                    if (cellValue is string)
                    {
                        genericCellErrors.Add(cellErrorInfo);
                    }
                    else
                    {
                        multiCellErrors.Add(cellErrorInfo);
                    }

                }
            }

            return (multiCellErrors, genericCellErrors);
        }

        private CellErrorInfo BuildCellErrorInfo(Range cell, object cellValue, ExcelApplication excelApp, bool isDynamicArrayAware)
        {
            var formula = cell.SafeGetFormula();

            // When the cell gives no formula and dynamic-array handling is on, the formula of its
            // spill parent is used instead; with no parent it becomes null.
            if (string.IsNullOrEmpty(formula) &&
                isDynamicArrayAware)
            {
                formula = excelApp.GetSpillParent(cell)?.SafeGetFormula();
            }

            var cellErrorInfo = new CellErrorInfo
            {
                Address = cell.SafeGetAddress(),
                Formula = formula
            };

            if (cellValue is string stringValue)
            {
                cellErrorInfo.Error = stringValue;
            }

            else if (cellValue is int intValue)
            {
                // The code already passed the ContainsKey check in IsErrorValue, so this lookup
                // finds it; values of any other type leave Error unset.
                cellErrorInfo.Error = ExcelErrorCodes[intValue];
            }

            return cellErrorInfo;
        }

        /// <summary>
        /// Determines if the cell value is an error value.
        /// </summary>
        /// <param name="cellValue">
        /// The cell Value.
        /// </param>
        /// <returns>
        /// The <see cref="bool"/>.
        /// </returns>
        internal static bool IsErrorValue(object cellValue)
        {
            // Only integers count as built-in errors; strings and every other type return false
            // here.
            if (cellValue is int intValue)
            {
                return ExcelErrorCodes.ContainsKey(intValue);
            }
            return false;
        }

        private static bool IsErrorValue(object cellValue, HashSet<string> otherErrors)
        {
            if (IsErrorValue(cellValue))
            {
                return true;
            }

            //if the error value is a string have to check if matches the filter
            if (cellValue is string stringValue)
            {
                // A null filter means no string is treated as an error.
                return otherErrors != null && otherErrors.Contains(stringValue);
            }

            return false;
        }

        #endregion
    }
}
