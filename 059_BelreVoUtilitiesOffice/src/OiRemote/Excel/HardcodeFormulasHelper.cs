using Microsoft.Office.Interop.Excel;
using System;
using Exl = BelreVo.Utilities.Office.Excel;  /* This is the namespace from BelreVo.Utilities.Office containing Excel-related classes */
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Office.OiRemote.Excel
{
    /// <summary>
    /// Provides functionality to convert formulas to collection of static values.
    /// </summary>
    internal class HardcodeFormulasHelper
    {
        private readonly SpreadsheetHandler _spreadsheetHandler;

        /// <summary>
        /// Initializes a new instance of the <see cref="HardcodeFormulasHelper"/> class.
        /// </summary>
        /// <param name="spreadsheetHandler">Helps with manipulating and reading the contents of the Excel spreadsheet.</param>
        /// <exception cref="ArgumentNullException"><paramref name="spreadsheetHandler"/> is null.</exception>
        public HardcodeFormulasHelper(SpreadsheetHandler spreadsheetHandler)
        {
            // The handler is needed to parse formulas when deciding which cells to convert.
            _spreadsheetHandler = spreadsheetHandler ?? throw new ArgumentNullException(nameof(spreadsheetHandler));
        }

        /// <summary>
        /// Converts the formula of the cell to static value
        /// </summary>
        /// <param name="cell">The cell in which to convert the formula to static value.</param>
        /// <param name="formulasToHardCode">
        /// The list of functions for formula hardcoding.
        /// If form parameter is not empty, then only they will be hardcoded.
        /// Cannot be used with <see cref="formulasToNotHardCode"/>.
        /// </param>
        /// <param name="formulasToNotHardCode">
        /// The list of functions that are not to be hardcoded, 
        /// even if they match <see cref="formulasToHardCode"/>.
        /// </param>
        /// <param name="excelApp">
        /// The excel application instance. This function has dependency on this app instance in order to determine and find
        /// the dynamic array range when needed. This app instance must be the same instance as the one being used for the current
        /// execution context. More specifically, the Excel application instance must be the same instance as the host instance of
        /// <paramref name="cell"/>
        /// </param>
        internal void HardcodeFormulaValue(Range cell, Exl.ExcelApplication excelApp,
            HashSet<string> formulasToHardCode = null,
            HashSet<string> formulasToNotHardCode = null)
        {
            if (cell.HasFormula)
            {
                if (ShouldHardcodeFormula(cell, formulasToHardCode, formulasToNotHardCode))
                {
                    // If this cell happens to be a part of Spilled array formula,
                    // this will be the anchor cell that holds the end results in its display value.
                    if (cell.HasArray)
                    {
                        // Spilling range found. 
                        Range target = cell.CurrentArray;

                        // Ensure cell is an anchor cell where it holds the current spilling results.
                        if (cell.Row != target.Row || cell.Column != target.Column)
                        {
                            // Only the top-left anchor converts the array, and it writes the whole
                            // CurrentArray at once. Other cells of the same array are skipped so
                            // it is not rewritten once per cell.
                            return;
                        }

                        // Error values are replaced by their displayed text, so the error stays
                        // visible as a plain string instead of a live error.
                        target.Value2 = ReplaceErrorsWithText(target);
                    }
                    else
                    {
                        // Spillage anchor points (enveloped by other dynamic array functions)
                        // could also exist inside other functions (such as CONCAT, LOOKUP, etc)
                        // Because there are hidden spillage cells, we need to enumerate these cells
                        // and look for error values to wipe out.
                        Range target = excelApp.GetSpillingToRange(cell);

                        // A null range means the cell does not spill, so only the cell itself is
                        // converted.
                        if (target is null)
                        {
                            // Default case
                            cell.Value2 = ReplaceErrorsWithText(cell);
                            return;
                        }

                        // Writing a constant into the anchor removes its formula and clears the
                        // spilled cells, so the spilled values are read first and written back
                        // afterwards to keep them as fixed values.
                        object spillValuesHolder = ReplaceErrorsWithText(target);
                        cell.Value2 = ReplaceErrorsWithText(cell);

                        // This restores the spilled values captured before the anchor was
                        // overwritten, including the anchor's own position, with error values
                        // already replaced by their displayed text.
                        target.Value2 = spillValuesHolder;
                    }
                }
            }
        }

        private static object ReplaceErrorsWithText(Range range)
        {
            object values = range.Value2;
            if (values is object[,] array)
            {
                int rowBase = array.GetLowerBound(0);
                int colBase = array.GetLowerBound(1);
                for (int r = rowBase; r <= array.GetUpperBound(0); r++)
                {
                    for (int c = colBase; c <= array.GetUpperBound(1); c++)
                    {
                        if (SpreadsheetHandler.IsErrorValue(array[r, c]))
                        {
                            array[r, c] = ((Range)range.Cells[r - rowBase + 1, c - colBase + 1]).Text;
                        }
                    }
                }
                return array;
            }

            return SpreadsheetHandler.IsErrorValue(values) ? range.Text : values;
        }

        private IEnumerable<string> ExtractFunctionNames(Range cell)
        {
            try
            {
                // Function tokens are de-duplicated case-insensitively, so SUM and sum count as
                // one name.
                return _spreadsheetHandler.ParseCellFormula(cell, ParsingLevel.StringOnly)
                    .Where(t => t.Type == Exl.ExcelFormulaTokenType.Function && !string.IsNullOrWhiteSpace(t.Value))
                    .Select(t => t.Value)
                    .Distinct(StringComparer.OrdinalIgnoreCase);
            }
            catch
            {
                // Hardcoding the function is a best effort - if we can't verify the function names, just do it regardless
                return Enumerable.Empty<string>();
            }
        }

        /// <summary>
        /// Returns the information regarding whether the formula is to be hardcoded or not.
        /// </summary>
        /// <param name="cell">The cell containing desired formula.</param>
        /// <param name="formulasToHardCode">
        /// The list of functions for formula hardcoding.
        /// If form parameter is not empty, then only they will be hardcoded.
        /// Cannot be used with <see cref="formulasToNotHardCode"/>.
        /// </param>
        /// <param name="formulasToNotHardCode">
        /// The list of functions that are not to be hardcoded, 
        /// even if they match <see cref="formulasToHardCode"/>.
        /// </param>
        /// <returns>True - if it contains the functions defined by the parameters. False - otherwise.</returns>
        internal bool ShouldHardcodeFormula(Range cell, HashSet<string> formulasToHardCode = null,
            HashSet<string> formulasToNotHardCode = null)
        {
            // This is checked here as well as by the caller because the method is internal and can
            // be called on its own.
            if (!cell.HasFormula)
            {
                return false;
            }

            // A null set and an empty set are treated the same, as "no restriction".
            bool hardCodeAllowedOnly = formulasToHardCode != null && formulasToHardCode.Count > 0;
            bool hardCodeForbidOnly = formulasToNotHardCode != null && formulasToNotHardCode.Count > 0;

            // The list is materialized so the formula is parsed once, even though several branches
            // enumerate it.
            var workbookFunctions = ExtractFunctionNames(cell).ToList();

            // Any on an empty function list is false, so a formula with no recognized functions is
            // not hardcoded when only an allow list is given.
            if (hardCodeAllowedOnly && !hardCodeForbidOnly)
            {
                /* If hardCodeAllowedOnly, then check if any of the functions of the formula are those that are
                 * expected. If there is at least one function of that, then it is considered to be expected.
                 */
                return workbookFunctions.Any(func => formulasToHardCode.Contains(func, StringComparer.OrdinalIgnoreCase));
            }

            // If parsing fails, or the formula holds no functions, the list is empty and All
            // returns true, so the cell is left as a formula in this branch.
            if (!hardCodeAllowedOnly && hardCodeForbidOnly)
            {
                //If !hardCodeAllowedOnly, then hardCodeForbidOnly, and we need to check
                // that the formula doesn't consist of only forbidden functions.

                return !workbookFunctions.All(func => formulasToNotHardCode.Contains(func, StringComparer.OrdinalIgnoreCase));
            }

            if (hardCodeAllowedOnly && hardCodeForbidOnly)
            {
                bool hardCodeAllowedResult = workbookFunctions.Any(func => formulasToHardCode.Contains(func));

                bool hardCodeDontAllowedResult = workbookFunctions.All(func => formulasToNotHardCode.Contains(func));

                // With allowed {SUM} and forbidden {VLOOKUP}, =VLOOKUP(...) returns false and
                // =SUM(VLOOKUP(...)) returns true. An allowed match wins, and so does any function
                // outside the forbidden set.
                return hardCodeAllowedResult || !hardCodeDontAllowedResult;
            }

            //If neither allowed or forbidden functions, then the formula should be hardcoded
            return true;
        }
    }
}
