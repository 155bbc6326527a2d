/*
 * Holds one FDS function call found in a cell formula and turns its argument text into a symbol,
 * an FQL formula and an optional custom NA value. ExcelFormulaSplitter builds it with a copy of
 * the whole cell formula in which commas nested deeper than the call's own argument list are
 * already escaped, plus the paren positions in that copy. ParseFormula must then be called to fill
 * the remaining properties. Evaluation goes through the Excel application, and the symbol and
 * custom NA arguments that are not quoted literals are noted in CellReferences, which is also
 * handed to ResolveReferencesAndConcatenation.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.Lib.Excel
{
    public class EqualsFdsExcelFormulaSection : ExcelFormulaSection
    {
        public EqualsFdsExcelFormulaSection(Microsoft.Office.Interop.Excel.Range cell, string fullFormula, int start, int end, string formula, StringBuilder inputsCommaEscaped, int commaEscapedOpenParen, int commaEscapedCloseParen)
            : base(cell, fullFormula, start, end)
        {
            InputsCommaEscaped = inputsCommaEscaped;
            Formula = formula;
            CommaEscapedOpenParen = commaEscapedOpenParen;
            CommaEscapedCloseParen = commaEscapedCloseParen;
            CellReferences = new Dictionary<string, CellReferenceValue>();
        }

        public string Formula { get; set; }
        /// <summary>
        /// Index of the call's open paren in InputsCommaEscaped; escaping only happens after it, so
        /// this is also its index in the original formula.
        /// </summary>
        public int CommaEscapedOpenParen { get; set; }
        /// <summary>
        /// Index of the matching close paren in InputsCommaEscaped, which can lie past its original
        /// position because each escaped comma adds four characters.
        /// </summary>
        public int CommaEscapedCloseParen { get; set; }
        public StringBuilder InputsCommaEscaped { get; set; }
        public bool IsRow { get; set; }
        public bool IsFdsLive { get; set; }
        public string Symbol { get; set; }
        public string FqlFormula { get; set; }
        public string FqlFormulaForDisplay { get; set; }
        public string NaMode { get; set; }
        public string CustomNa { get; set; }
        public bool IsArray { get; private set; }
        public int ArrayRowOffset { get; private set; }
        public int ArrayColumnOffset { get; private set; }
        public bool RetryReferenceEvaluation { get; set; }
        public Dictionary<string, CellReferenceValue> CellReferences { get; set; }

        public const string Comma = ",";
        /// <summary>
        /// Written in place of a nested comma so that splitting on Comma breaks only at top-level
        /// arguments; each argument is restored with Replace(CommaEscape, Comma).
        /// </summary>
        public const string CommaEscape = "_%*@_";
        /// <summary>
        /// Matches the call name through its open paren: FDS, an optional R, then an optional one
        /// of B, C, N or Z, or FDSLIVE instead; e.g. FDS(, FDSRC( or FDSLIVE(.
        /// </summary>
        public const string EqualsFdsPattern = @"FDS(([R]?[BCNZ]?)|LIVE)\(";

        public bool ParseFormula()
        {
            try
            {
                if (!AppDependentObjectFactory.IsAppAvailable)
                {
                    return false;
                }

                //flags that won't affect any parsing (yet)
                IsRow = Regex.IsMatch(Formula, "R");
                IsFdsLive = Regex.IsMatch(Formula, "LIVE");

                //NA mode
                var isNaMatch = Regex.Match(Formula, "[BCNZ]");
                // The first of B, C, N or Z in the name is the NA mode; FDS( and FDSLIVE( contain
                // none, so the mode is empty.
                NaMode = isNaMatch.Success ? Formula.Substring(isNaMatch.Index, 1) : string.Empty;

                //Symbol + FQL + optional custom NA
                string inputsString = InputsCommaEscaped.ToString((CommaEscapedOpenParen + 1),
                    CommaEscapedCloseParen - CommaEscapedOpenParen - 1);

                // Splitting on the raw comma breaks only between top-level arguments; e.g.
                // FDS(A1,"P_PRICE(0,-1)") gives two items, because the inner comma sits at paren
                // level 2 and was escaped.
                var inputsArray = new List<string>(inputsString.Split(Comma.ToCharArray()[0]));
                // Mode C takes a leading custom NA argument and so needs exactly three arguments;
                // every other mode needs exactly two.
                if (inputsArray.Count != (NaMode == "C" ? 3 : 2))
                {
                    return false;
                }

                //if custom NA use it, then remove param
                if (inputsArray.Count == 3)
                {
                    // An empty custom NA argument becomes "0".
                    CustomNa = inputsArray[0].Length == 0 ? "0" : inputsArray[0].Replace(CommaEscape, Comma);
                    inputsArray.RemoveAt(0);
                }
                //set values
                Symbol = inputsArray[0].Replace(CommaEscape, Comma);
                FqlFormula = inputsArray[1].Replace(CommaEscape, Comma);

                // Keep a version that has cell references intact in the FQL formula, for display purposes
                FqlFormulaForDisplay = ExcelFormulaParser.ResolveReferencesAndConcatenation(FqlFormula, false, CellReferences);

                //evaluate to get value
                Symbol = EvaluateAndNoteCellReferences(Symbol, CellReferences);

                // Populate the CellReferences dictionary passing in the string to evaluate
                string retValue = "";
                // If Excel can evaluate the whole FQL argument, its result replaces it; otherwise
                // the parser resolves references and concatenation, using the same CellReferences
                // dictionary.
                if (Globals.ExcelApplication.TryEvaluate(FqlFormula, ref retValue))
                {
                    FqlFormula = retValue;
                }
                else
                {
                    FqlFormula = ExcelFormulaParser.ResolveReferencesAndConcatenation(FqlFormula, true, CellReferences);
                }

                // A "0" value, including the one produced from an empty argument, is kept as
                // written; any other value is evaluated and noted like the symbol.
                if (CustomNa != "0")
                {
                    CustomNa = EvaluateAndNoteCellReferences(CustomNa, CellReferences);
                }

                IsArray = Globals.ExcelApplication.IsArray(Cell);
                //get array offsets if this is an array
                int rowOffset, colOffset;
                // Offsets change only when CellArrayOffsets reports success; otherwise they keep
                // their values, which are 0 for a new section.
                if (Globals.ExcelApplication.CellArrayOffsets(Cell, out rowOffset, out colOffset, true))
                {
                    ArrayRowOffset = rowOffset;
                    ArrayColumnOffset = colOffset;
                }

                // Normalize to all upper case for syntax highlighting
                Symbol = Symbol.ToUpper();
                FqlFormula = FqlFormula.ToUpper();
                FqlFormulaForDisplay = FqlFormulaForDisplay.ToUpper();

                return true;
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                // A COM failure from Excel is not logged; it sets RetryReferenceEvaluation and
                // returns false.
                RetryReferenceEvaluation = true;
                return false;
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
            return false;
        }

        #region Private Methods

        /// <summary>
        /// Evaluates the expression through Excel and returns the result. Unless the expression is
        /// empty or starts or ends with a double quote, the result is stored under the expression
        /// text: A1 is recorded with its value, while a literal "AAPL" is not. A repeated
        /// expression overwrites its earlier entry.
        /// </summary>
        private static string EvaluateAndNoteCellReferences(string expression, Dictionary<string, CellReferenceValue> cellReferences)
        {
            string val = Globals.ExcelApplication.Evaluate(expression);

            if (!string.IsNullOrEmpty(expression) && !expression.StartsWith("\"") && !expression.EndsWith("\""))
            {
                // Note cell references arguments separately so we can serialize them separately for retrieving in JS
                cellReferences[expression] = new CellReferenceValue(val);
            }

            return val;
        }

        #endregion
    }
}
