/*
 * Splits a cell formula that starts with = into ordered sections: FDS function calls, the text
 * between them, and the cell references found in that text. Each section's start and end are
 * inclusive positions in the formula. SplitEqualsFdsCodes runs these stages in order, and the
 * first stage that returns false makes the whole split return false. When recursion levels are
 * given, a reference whose cell holds a formula containing an FDS call is replaced by the sections
 * of that formula, split by calling SplitEqualsFdsCodes again. Exceptions are logged and turned
 * into false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Lib.Excel
{
    public class ExcelFormulaSplitter
    {
        #region Mockables
        /// <summary>
        /// Tests can assign this to replace the Excel range check; while it is null, IsValidRange
        /// asks Excel.
        /// </summary>
        internal static Func<string, bool> TestIsValidRange;
        private static bool IsValidRange(string address)
        {
            return TestIsValidRange != null ? TestIsValidRange(address) : Globals.ExcelApplication.IsValidRange(address);
        }
        #endregion


        #region Public Methods

        /// <summary>
        /// Returns false for blank formulas and for ones not starting with =.
        /// resolveCellRefsRecursionLevels is the number of reference hops to expand: with 2, a
        /// reference to B1 is replaced by B1's sections and references inside B1 are expanded once
        /// more; with 0, no reference is replaced. cellReferences, if given, is shared across every
        /// level and receives each expanded reference whose cell holds a formula, keyed by the
        /// reference text.
        /// </summary>
        public static bool SplitEqualsFdsCodes(string cellFormula, Microsoft.Office.Interop.Excel.Range cell, int resolveCellRefsRecursionLevels, out List<ExcelFormulaSection> results, Dictionary<string, CellReferenceValue> cellReferences = null)
        {
            results = null;

            try
            {
                if (string.IsNullOrWhiteSpace(cellFormula) || !cellFormula.StartsWith("="))
                {
                    return false;
                }

                List<EqualsFdsExcelFormulaSection> equalsFdsCodeResults;
                if (!GetEqualsFdsExcelFormulaSections(out equalsFdsCodeResults, cell, cellFormula))
                {
                    return false;
                }

                List<ExcelFormulaSection> textSectionResults;
                if (!PopulateTextExcelFormulaSections(equalsFdsCodeResults, out textSectionResults, cell, cellFormula))
                {
                    return false;
                }

                // Split on cell references
                List<ExcelFormulaSection> totallySplitResults;
                if (!SplitOnCellReferences(textSectionResults, out totallySplitResults))
                {
                    return false;
                }
                results = totallySplitResults;

                // Then replace the cell references with the formulas they reference
                if (resolveCellRefsRecursionLevels > 0)
                {
                    List<ExcelFormulaSection> formulaResults;
                    // Passing the level minus one lets the nested split inside
                    // ReplaceCellReferences expand one hop fewer, which bounds the recursion even
                    // when cells reference each other in a cycle.
                    if (!ReplaceCellReferences(totallySplitResults, resolveCellRefsRecursionLevels - 1, out formulaResults, cellReferences))
                    {
                        return false;
                    }
                    results = formulaResults;
                }

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            return false;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Finds each FDS call by regex, then scans forward from its open paren and counts paren
        /// depth to find the matching close paren. Each call gets its own copy of the whole formula
        /// in which commas at depth 2 or more are replaced by CommaEscape, so the section can later
        /// split its arguments on plain commas. Parens between single quotes, as in quoted sheet
        /// names, do not change the depth. If any call lacks a matching close paren, the method
        /// returns false.
        /// </summary>
        private static bool GetEqualsFdsExcelFormulaSections(out List<EqualsFdsExcelFormulaSection> results, Microsoft.Office.Interop.Excel.Range cell, string cellFormula)
        {
            try
            {
                results = null;

                List<EqualsFdsExcelFormulaSection> formulas = new List<EqualsFdsExcelFormulaSection>();

                var matches = Regex.Matches(cellFormula, EqualsFdsExcelFormulaSection.EqualsFdsPattern);

                foreach (Match match in matches)
                {
                    // First escape any commas not at level 1 in this formula section
                    StringBuilder inputsCommaEscaped = new StringBuilder(cellFormula);
                    // The pattern ends with the open paren, so its index is the last character of
                    // the match.
                    int openParen = match.Index + match.Length - 1;
                    int closeParen = -1;
                    int level = 1;
                    bool isInSingleQuote = false;
                    // extraOffset counts characters of the original formula from after the open
                    // paren through the close paren, so the end index stays in original positions
                    // even though the copy grows.
                    int extraOffset = 0;

                    // Start parsing after this open paren
                    for (int i = openParen + 1; i < inputsCommaEscaped.Length; i++)
                    {
                        extraOffset++;
                        // If just keeping track of commas, escape all commas at level > 1
                        if (inputsCommaEscaped[i] == EqualsFdsExcelFormulaSection.Comma[0] && level > 1)
                        {
                            // Escape the comma we just found since not at level 1
                            inputsCommaEscaped.Remove(i, 1).Insert(i, EqualsFdsExcelFormulaSection.CommaEscape);
                            // The escape is five characters in place of one. Subtracting four
                            // here, then counting the four remaining escape characters as the loop
                            // walks over them, leaves a net of one for the original comma.
                            extraOffset -= EqualsFdsExcelFormulaSection.CommaEscape.Length - EqualsFdsExcelFormulaSection.Comma.Length;
                            continue;
                        }
                        // Otherwise, keep parsing looking for close parens
                        else
                        {
                            // Flip flag if hit a single quote
                            if (inputsCommaEscaped[i] == '\'')
                            {
                                isInSingleQuote = !isInSingleQuote;
                            }
                            // If not in a single quote, keep track of paren level
                            if (!isInSingleQuote)
                            {
                                // If found another open paren, increment level
                                if (inputsCommaEscaped[i] == '(')
                                {
                                    level++;
                                }
                                // If found a close paren
                                else if (inputsCommaEscaped[i] == ')')
                                {
                                    // Decrement level
                                    level--;
                                    // If back down to level 0, found the close paren we were looking for
                                    if (level == 0)
                                    {
                                        closeParen = i;
                                        break;
                                    }
                                }
                            }
                        }
                    }

                    // Bail out if we don't have complete code
                    if (closeParen < 0)
                    {
                        return false;
                    }

                    // The end index is the close paren in the original formula. For =FDS(A1,B1)
                    // the match is at 1 with length 4 and the scan counts the six characters
                    // A1,B1), so the end is 1 + 4 + 6 - 1 = 10, the final paren. The paren indices
                    // passed along refer to the escaped copy.
                    EqualsFdsExcelFormulaSection section = new EqualsFdsExcelFormulaSection((Microsoft.Office.Interop.Excel.Range)cell, cellFormula, match.Index,
                                                                                match.Index + match.Value.Length + extraOffset - 1, match.Value,
                                                                                inputsCommaEscaped, openParen, closeParen);
                    formulas.Add(section);
                }

                results = formulas;

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                results = null;
            }
            return false;
        }

        /// <summary>
        /// Fills the gaps around FDS sections with text sections, so the list covers the formula
        /// after the leading = in order. Indices are inclusive, so the covered span runs from 1 to
        /// Length - 1.
        /// </summary>
        private static bool PopulateTextExcelFormulaSections(List<EqualsFdsExcelFormulaSection> inputs, out List<ExcelFormulaSection> results, Microsoft.Office.Interop.Excel.Range cell, string cellFormula)
        {
            try
            {
                results = new List<ExcelFormulaSection>(inputs);

                // Populate all non-Equals FDS code parts of the formula as text formula sections (since these can contain cell references)
                if (results.Count == 0)
                {
                    // With no FDS call, the whole formula after the = becomes one text section;
                    // e.g. =A1+B1 gives 1..5.
                    TextExcelFormulaSection fullTextSection = new TextExcelFormulaSection(cell, cellFormula, 1,
                                                                                           cellFormula.Length - 1);
                    results.Add(fullTextSection);
                }
                else
                {
                    // Stepping by two after each insert lands on the next FDS section, because the
                    // inserted text pushed it one place further: [F0, F1, F2] becomes [F0, T, F1,
                    // T, F2]. The bound is read again on each pass as the list grows.
                    for (int i = 0; i < (results.Count - 1); i++, i++)
                    {
                        TextExcelFormulaSection middleTextSection = new TextExcelFormulaSection(cell, cellFormula, results[i].EndIndex + 1,
                                                                                                results[i + 1].StartIndex - 1);
                        results.Insert(i + 1, middleTextSection);
                    }

                    // For =1+FDS(A1,B1) the call starts at 3, so text 1..2 holding 1+ goes before
                    // it; no trailing text is added because the call ends at 12, the last index.
                    if (results.Count > 0 && results[0].StartIndex > 1)
                    {
                        TextExcelFormulaSection startTextSection = new TextExcelFormulaSection(cell, cellFormula, 1, results[0].StartIndex - 1);
                        results.Insert(0, startTextSection);
                    }
                    if (results.Count > 0 && results[results.Count - 1].EndIndex < (cellFormula.Length - 1))
                    {
                        TextExcelFormulaSection endTextSection = new TextExcelFormulaSection(cell, cellFormula, results[results.Count - 1].EndIndex + 1,
                                                                                             cellFormula.Length - 1);
                        results.Add(endTextSection);
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            results = null;
            return false;
        }

        /// <summary>
        /// Splits one text section into text and reference sections. It tokenizes the text as a
        /// formula of its own and keeps range operands at level 0 that Excel, or the test hook,
        /// accepts as ranges. Returns false if the tokenizer throws, and the caller then keeps the
        /// section whole.
        /// </summary>
        private static bool SplitOnCellReferences(TextExcelFormulaSection section, out List<ExcelFormulaSection> results)
        {
            try
            {
                results = null;

                ExcelFormula formula = null;
                try
                {
                    formula = new ExcelFormula("=" + section.Text);
                }
                catch (Exception)
                {
                    // Supress as it might be unparseable this early
                    return false;
                }

                // Collect all the valid interesting ranges
                List<string> validRanges = new List<string>();
                foreach (ExcelFormulaToken token in formula)
                {
                    if (token.Type == ExcelFormulaTokenType.Operand && 
                        token.Subtype == ExcelFormulaTokenSubtype.Range &&
                        token.Level == 0 &&
                        IsValidRange(token.Value))
                    {
                        validRanges.Add(token.Value);
                    }
                }

                // Map all the location and length of start range index of each potential range
                Dictionary<int, int> cellRefStartIndexToLength = new Dictionary<int, int>();
                // Double-quoted literals are overwritten with null characters of the same length,
                // so reference text inside strings is not found while positions stay aligned with
                // section.Text.
                string remainingFormulaToSearch = Regex.Replace(section.Text, "\"[^\"]*\"", m => new string('\0', m.Length));
                // Process bigger ranges first
                foreach (string validRange in validRanges.OrderByDescending(x => x.Length))
                {
                    // Prevent enumeration modification error when updating remaining formula
                    foreach (int rangeIndex in new List<int>(ExcelFormulaSplitter.IndexOfAll(remainingFormulaToSearch, validRange)))
                    {
                        // A start index already claimed by a longer range is not reused, and each
                        // claimed span is blanked so that shorter ranges cannot match inside it.
                        if (!cellRefStartIndexToLength.ContainsKey(rangeIndex))
                        {
                            cellRefStartIndexToLength[rangeIndex] = validRange.Length;
                            remainingFormulaToSearch = remainingFormulaToSearch.Remove(rangeIndex, validRange.Length).Insert(rangeIndex, new string('\0', validRange.Length));
                        }
                    }
                }

                results = new List<ExcelFormulaSection>();

                int index = 0;
                // Starts are walked in ascending order; the text before each reference and the
                // reference itself are emitted with indices shifted by section.StartIndex into the
                // full formula, and index then moves past the reference.
                foreach (int cellRefStartIndex in cellRefStartIndexToLength.Keys.OrderBy(x => x))
                {
                    if (index != cellRefStartIndex)
                    {
                        TextExcelFormulaSection firstSection = new TextExcelFormulaSection(section.Cell, section.FullFormula, section.StartIndex + index, section.StartIndex + cellRefStartIndex - 1);
                        results.Add(firstSection);
                    }
                    RangeExcelFormulaSection rangeSection
                        = new RangeExcelFormulaSection(section.Cell, section.FullFormula, section.StartIndex + cellRefStartIndex, section.StartIndex + cellRefStartIndex + cellRefStartIndexToLength[cellRefStartIndex] - 1);
                    results.Add(rangeSection);
                    index = cellRefStartIndex + cellRefStartIndexToLength[cellRefStartIndex];
                }
                // Add rest of formula if there is any left
                if (index != remainingFormulaToSearch.Length)
                {
                    TextExcelFormulaSection lastSection = new TextExcelFormulaSection(section.Cell, section.FullFormula, section.StartIndex + index, section.StartIndex + remainingFormulaToSearch.Length - 1);
                    results.Add(lastSection);
                }

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            results = null;
            return false;
        }


        /// <summary>
        /// Replaces each text section by its split; FDS sections, range sections and text whose
        /// split fails are kept as they are.
        /// </summary>
        private static bool SplitOnCellReferences(List<ExcelFormulaSection> sections, out List<ExcelFormulaSection> results)
        {
            try
            {
                results = new List<ExcelFormulaSection>();

                // Split on cell references
                foreach (ExcelFormulaSection section in sections)
                {
                    List<ExcelFormulaSection> cellRefSplitResults;
                    if (section is TextExcelFormulaSection && SplitOnCellReferences(section as TextExcelFormulaSection, out cellRefSplitResults) && cellRefSplitResults != null)
                    {
                        results.AddRange(cellRefSplitResults);
                    }
                    else
                    {
                        results.Add(section);
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            results = null;
            return false;
        }

        /// <summary>
        /// For each range section, reads the referenced cell's formula through Excel and splits it
        /// with SplitEqualsFdsCodes at the given level. Only if that split yields at least one FDS
        /// section do its sections take the reference's place; otherwise the reference section
        /// stays. Returns false with no results when Excel is unavailable.
        /// </summary>
        private static bool ReplaceCellReferences(List<ExcelFormulaSection> sections, int resolveCellRefsRecursionLevels, out List<ExcelFormulaSection> results, Dictionary<string, CellReferenceValue> cellReferences)
        {
            try
            {
                results = null;

                if(!AppDependentObjectFactory.IsAppAvailable)
                {
                    return false;
                }

                results = new List<ExcelFormulaSection>();

                foreach (ExcelFormulaSection section in sections)
                {
                    List<ExcelFormulaSection> formulaSplitResults = null;
                    // Want to recognize if we really find an FDS code to replace
                    bool foundSomethingToConvert = false;

                    // If this is a cell reference (range), see if it is a formula and replace it with its formula
                    RangeExcelFormulaSection rangeSection = section as RangeExcelFormulaSection;
                    if (rangeSection != null)
                    {
                        // Check the referenced cell for a formula, replace it, and split that on FDS codes
                        Microsoft.Office.Interop.Excel.Range cellReferencedCell = Globals.ExcelApplication.GetRange(rangeSection.Text);
                        // A Formula value that is not a string, such as the array Excel returns
                        // for a multi-cell range, gives null, and the reference is then left as
                        // is.
                        string cellReferencedCellFormula = cellReferencedCell.Formula as string;
                        if (!string.IsNullOrWhiteSpace(cellReferencedCellFormula) &&
                            cellReferencedCellFormula.StartsWith("="))
                        {
                            // Pass in cell references so we can serialize them along with the FQL and Symbol results
                            ExcelFormulaSplitter.SplitEqualsFdsCodes(cellReferencedCellFormula, cellReferencedCell, resolveCellRefsRecursionLevels, out formulaSplitResults, cellReferences);

                            if (cellReferences != null)
                            {
                                // Also record each cell reference separately so we can resolve them in JS later by formula AND symbol
                                cellReferences[rangeSection.Text] = new CellReferenceValue(cellReferencedCellFormula);
                            }
                        }
                        // If we do have some result sections from the referenced cell's formula, just see if they include at least one FDS code so we don't treat an invalid cell formula as an FDS formula
                        if (formulaSplitResults != null)
                        {
                            foreach (ExcelFormulaSection formulaSection in formulaSplitResults)
                            {
                                if (formulaSection is EqualsFdsExcelFormulaSection)
                                {
                                    // Believe we found valid fds to convert, keep checking to see if we have any more things to convert
                                    foundSomethingToConvert = true;
                                    break;
                                }
                            }
                        }
                    }
                    //any output from contained formula was valid
                    if ((formulaSplitResults != null) && foundSomethingToConvert)
                    {
                        results.AddRange(formulaSplitResults);
                    }
                    else
                    {
                        results.Add(section);
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            results = null;
            return false;
        }

        /// <summary>
        /// Returns the start of each non-overlapping occurrence of subString, matched literally
        /// because it is regex-escaped; e.g. A1 in A1+A1 gives 0 and 3. The query runs lazily when
        /// it is enumerated.
        /// </summary>
        static public IEnumerable<int> IndexOfAll(string sourceString, string subString)
        {
            return from Match m in Regex.Matches(sourceString, Regex.Escape(subString))
                   select m.Index;
        }
        #endregion
    }
}
