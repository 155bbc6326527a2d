/*
 * Represents a slice of a cell's formula text and, for text slices, evaluates what it can of that
 * slice through Excel. A section keeps the whole formula plus inclusive start and end indexes.
 * TryEvaluateFunctions tokenizes the slice, evaluates each outermost function call and each
 * top-level range reference, and writes the values back into the slice text. Along the way it
 * fills the caller's cellReferences dictionary.
 */
namespace BelreVo.TaskPane.Lib.Excel
{
    using System.Collections.Generic;
    using System.Linq;

    using Microsoft.Office.Interop.Excel;

    using BelreVo.TaskPane.FuelService.Models;
    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Office.Excel;

    public abstract class ExcelFormulaSection
    {
        public Range Cell;
        
        protected ExcelFormulaSection(Range cell, string fullFormula, int start, int end)
        {
            this.FullFormula = fullFormula;
            this.StartIndex = start;
            this.EndIndex = end;
            this.Cell = cell;
        }

        public string FullFormula { get; set; }

        /// <summary>
        /// Both indexes are inclusive: for "=SUM(A1)" with StartIndex 1 and EndIndex 7, the length
        /// is 7 and Text is "SUM(A1)".
        /// </summary>
        public string Text => FullFormula.Substring(this.StartIndex, this.EndIndex - this.StartIndex + 1);

        public int StartIndex { get; set; }

        public int EndIndex { get; set; }       
    }

    public class TextExcelFormulaSection : ExcelFormulaSection
    {
        public TextExcelFormulaSection(Range cell, string fullFormula, int start, int end) : base(cell, fullFormula, start, end)
        {            
        }

        /// <summary>
        /// Returns false when Excel is unavailable, on any failed evaluation or on unbalanced
        /// calls, with result left as ""; entries already added to cellReferences stay there.
        /// </summary>
        public bool TryEvaluateFunctions(out string result, Dictionary<string, CellReferenceValue> cellReferences)
        {
            result = "";
            string functionValue = null;
            string referenceValue = null;
            try
            {
                if (!AppDependentObjectFactory.IsAppAvailable)
                {
                    return false;
                }

                // The "=" prefix makes the tokenizer treat the slice as a formula.
                var currentFormula = new ExcelFormula("=" + Text);
                // Keyed by the call text rebuilt from token values, so a substitution takes effect
                // only where that rebuilt text appears verbatim in Text.
                var nextNonNestedFunctionMapping = new Dictionary<string, string>();
                var referenceMapping = new Dictionary<string, string>();

                var currentFunction = "";
                // Function nesting depth; 0 means the tokens are outside any call.
                var currentFunctionNestedCount = 0;
                foreach (var token in currentFormula)
                {
                    // A start token raises the depth at any level, so nested calls become part of
                    // the outer call's text.
                    if (token.Type == ExcelFormulaTokenType.Function && token.Subtype == ExcelFormulaTokenSubtype.Start)
                    {
                        currentFunction += token.Value + "(";
                        currentFunctionNestedCount++;
                    }
                    else if (currentFunctionNestedCount > 0)
                    {
                        currentFunction += token.Value;
                        if (token.Type == ExcelFormulaTokenType.Function && token.Subtype == ExcelFormulaTokenSubtype.Stop)
                        {
                            currentFunction += token.Value + ")";
                            currentFunctionNestedCount--;
                            // Only the outermost call is evaluated: in "SUM(A1,MAX(B1))" nothing
                            // is evaluated until the SUM's closing token brings the depth back to
                            // 0.
                            if (currentFunctionNestedCount == 0)
                            {
                                try
                                {
                                    if (!Globals.ExcelApplication.TryEvaluate(currentFunction, ref functionValue))
                                    {
                                        return false;
                                    }
                                    nextNonNestedFunctionMapping[currentFunction] = functionValue;
                                }
                                catch (System.Exception ex)
                                {
                                    TPLogger.Info("Unable to evaluate Excel function", ex);
                                    return false;
                                }
                            }
                        }
                    }
                    else if (currentFunctionNestedCount == 0)
                    {
                        // A closing token at depth 0 has no matching start, so the slice is
                        // rejected.
                        if (token.Type == ExcelFormulaTokenType.Function && token.Subtype == ExcelFormulaTokenSubtype.Stop)
                        {
                            return false;
                        }
                        
                        if (token.Type == ExcelFormulaTokenType.Operand && token.Subtype == ExcelFormulaTokenSubtype.Range)
                        {
                            try
                            {
                                // If Excel became unavailable, the reference is skipped silently
                                // and stays as text in the result.
                                if (AppDependentObjectFactory.IsAppAvailable)
                                {
                                    if (!Globals.ExcelApplication.TryEvaluate(token.Value, ref referenceValue))
                                    {
                                        return false;
                                    }
                                    referenceMapping[token.Value] = referenceValue;
                                    // A reference that appears more than once overwrites the
                                    // caller's earlier entry for the same key.
                                    cellReferences[token.Value] = new CellReferenceValue(referenceValue);
                                }
                            }
                            catch (System.Exception ex)
                            {
                                TPLogger.Info("Unable to evaluate Excel function", ex);
                                return false;
                            }
                        }
                    }
                }
                
                // A call that was opened but never closed makes the whole slice fail.
                if (currentFunctionNestedCount != 0)
                {
                    return false;
                }

                result = Text;
                foreach (var mapping in nextNonNestedFunctionMapping)
                {
                    result = result.Replace(mapping.Key, mapping.Value);
                }

                // Longest references are replaced first, so "A10" is substituted before "A1" can
                // corrupt it into the A1 value followed by "0".
                foreach (var mapping in referenceMapping.Keys.OrderByDescending(x => x.Length))
                {
                    result = result.Replace(mapping, referenceMapping[mapping]);
                }

                return true;
            }
            catch (System.Exception ex)
            {
                TPLogger.Info(ex);
                return false;
            }
        }        
    }

    /// <summary>
    /// Adds no behavior; only the type marks the section as a range.
    /// </summary>
    public class RangeExcelFormulaSection : TextExcelFormulaSection
    {
        public RangeExcelFormulaSection(Range cell, string fullFormula, int start, int end) : base(cell, fullFormula, start, end)
        {
        }
    }
}
