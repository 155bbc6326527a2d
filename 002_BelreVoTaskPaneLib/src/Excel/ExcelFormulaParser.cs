/*
 * Classifies the formula in one Excel cell and fills the parser state inherited from
 * BaseFormulaParser, such as FormulaContext, FqlFormula, the flags and the cell references. The
 * constructor reads the cell's formula and value and then runs Parse. Parse tries the =FDS formula
 * path first, then the caret template path, then the CYDADEX path when a rollout flag is on, and
 * otherwise sets Context.Unknown. The =FDS path splits the formula into sections and joins
 * compatible =FDS sections and evaluated text sections into one FQL string, or keeps only the
 * first =FDS section. The CYDADEX and deactivation checks post COI events and read their answers
 * back from the same event object after posting.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Microsoft.Office.Interop.Excel;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Interop.CoiEvent;
using BelreVo.Interop.CoiDirector;


namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// Parsing runs only from the constructor, so an instance reflects the cell as it was when the
    /// instance was built.
    /// </summary>
    public class ExcelFormulaParser : BaseFormulaParser
    {
        /// <summary>
        /// The cell being parsed. The validation, deactivation and CYDADEX lookups all use it, so
        /// they refer to this cell and not to Excel's active cell.
        /// </summary>
        private readonly Range _cell;

        public ExcelFormulaParser(Range cell)
        {
            // An exception from reading the cell or from parsing is logged and swallowed. The
            // object then keeps whatever state was set before the failure, so FormulaContext may
            // stay at its default.
            try
            {
                _cell = cell;
                // Created before Parse because the =FDS splitter and the text-section evaluation
                // write references into this dictionary.
                CellReferences = new Dictionary<string, CellReferenceValue>();
                SelectionFormula = Globals.ExcelApplication.DynamicArrayAwareFormula(_cell);
                SelectionValue = Globals.ExcelApplication.CellValue(_cell);
                Parse();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// False when the context is Unknown, which Parse sets when every check fails, or None.
        /// </summary>
        public override bool IsValid
        {
            get
            {
                return FormulaContext != Context.Unknown && FormulaContext != Context.None;
            }
        }

        /// <summary>
        /// Set only by the =FDS path, so it stays false for template and CYDADEX results.
        /// </summary>
        public bool HasNowDerivedInputs { get; private set; }

        public Dictionary<string, CellReferenceValue> CellReferences { get; set; }

        /// <summary>
        /// Filled only when a CYDADEX cell is detected and the audit-data request returns a
        /// callback of this type.
        /// </summary>
        public Func<Dictionary<string, string>> DatalinkCallback { get; set; }

        /// <summary>
        /// Null until the property below is first read. After that it holds the feature check
        /// result for the lifetime of this instance.
        /// </summary>
        private bool? _cydadexAuditRolloutFlag = null;

        private bool _isCydaDexAuditEnabled
        { 
            get 
            {
                if (!_cydadexAuditRolloutFlag.HasValue)
                {
                    _cydadexAuditRolloutFlag = AtlasProductValidity.IsAtlasFeatureActive("CydadexAudit");
                }
                return _cydadexAuditRolloutFlag.Value;
            }
        }

        /// <summary>
        /// Sealed, so subclasses cannot change this detection order. A cell that matches several
        /// forms is classified by the first check that succeeds.
        /// </summary>
        protected sealed override void Parse()
        {
            RawFormula = SelectionFormula;

            if (TryParseAsEqualsFds())
                return;

            if (TryParseAsTemplate(SelectionValue))
                return;

            // Put the cydadex detection at the bottom so that it won't interfere with other formulae.
            if (_isCydaDexAuditEnabled && TryParseAsCydadex())
                return;

            // otherwise give up
            FormulaContext = Context.Unknown;
        }

        /// <summary>
        /// Sets only the context. The datalink callback is stored as a side effect of
        /// IsPartOfCydadexBody.
        /// </summary>
        private bool TryParseAsCydadex()
        {
            if (IsPartOfCydadexBody() == true)
            {
                FormulaContext = Context.Cydadex;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Runs a two-step COI exchange. It first asks whether the cell lies in a CYDADEX body and
        /// for that body's name, then SaveDatalinkId requests the audit data. Returns false on a
        /// negative answer, a null name, a failed second step or any exception.
        /// </summary>
        private bool IsPartOfCydadexBody()
        {
            try
            {
                var iCoiEvent = new CoiEventImplClass() as ICoiEvent;
                if (iCoiEvent == null)
                {
                    return false;
                }

                // Checks the parsed cell, which need not be Excel's active cell.
                var selectedCell = _cell;

                iCoiEvent.ActionID = "LEO.CheckCydaDexBody";
                iCoiEvent.SetProperty("SELECTED_CELL", selectedCell);
                // The answers are read from the same event object after the post. A missing or
                // non-bool RESULT throws, ends in the catch and returns false.
                Globals.CoiDirector.PostCoiEvent(iCoiEvent);

                if (!(bool)iCoiEvent.GetProperty("RESULT"))
                {
                    return false;
                }

                // If the property holds another type the cast throws, which also ends in the
                // catch.
                var cydadexName = (Microsoft.Office.Interop.Excel.Name)iCoiEvent.GetProperty("CYDADEX_NAME");

                if (cydadexName == null)
                {
                    return false;
                }

                if(!SaveDatalinkId(cydadexName, selectedCell))
                {
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error in detecting if selected cell is part of an CYDADEX: " + ex?.ToString());
                return false;
            }
        }

        /// <summary>
        /// Stores the callback only when RESULT is true and DATALINKID_CALLBACK is a Func returning
        /// a string dictionary. In every other case DatalinkCallback is left unchanged.
        /// </summary>
        private bool SaveDatalinkId( Microsoft.Office.Interop.Excel.Name cydadexName, Microsoft.Office.Interop.Excel.Range auditCell)
        {
            try
            {
                var iCoiEvent = new CoiEventImplClass() as ICoiEvent;
                if (iCoiEvent == null)
                {
                    return false;
                }

                iCoiEvent.ActionID = "LEO.CydaDexGetAuditData";
                iCoiEvent.SetProperty("SELECTED_CELL", auditCell);
                iCoiEvent.SetProperty("CYDADEX_NAME", cydadexName);

                Globals.CoiDirector.PostCoiEvent(iCoiEvent);

                if (!(bool)iCoiEvent.GetProperty("RESULT"))
                {
                    return false;
                }
                
                var callback = iCoiEvent.GetProperty("DATALINKID_CALLBACK") as Func<Dictionary<string,string>>;
                
                if (callback == null) 
                {
                    return false;
                }

                DatalinkCallback = callback;

                return true;
            }
            catch (Exception ex)
            {
                TPLogger.Error("Error in saving DatalinkCallback for selected CYDADEX Cell:" + ex?.ToString());
                return false;
            }
        }

        /// <summary>
        /// Handles cells whose value carries a caret template code. The value itself is scanned
        /// first. If the cell also has a data-validation input message, a deactivation record for
        /// the cell's address takes priority; otherwise the message is scanned too. IsCaratEquals
        /// and then IsCaratPercent decide whether the collected code is a recognised template.
        /// </summary>
        protected bool TryParseAsTemplate(string selectionValue)
        {
            // Trim because we need to detect =FDS templates easily that are left blank
            if (string.IsNullOrWhiteSpace(selectionValue))
                return false;

            // Both strings start empty and are passed by reference to each scan and then to the
            // two template checks.
            var caratCode = "";
            var caratFormula = "";

            GetCaratCodeFormula(selectionValue, ref caratCode, ref caratFormula, false);

            // NOTE: It would be easier to just use RESULT instead of InputMessage, but you can't get the name of the FPV from there, just the value

            if (!string.IsNullOrEmpty(SelectionValue.Trim()))
            {
                var inputMessage = Globals.ExcelApplication.CellValidationInputMessage(_cell);
                if (!string.IsNullOrEmpty(inputMessage))
                {
                    // deactivated FPVs will keep the caret, so it should fall through
                    string og;
                    string formula;
                    if (FdsXlInterface.GetDeactivationInfo(_cell.SafeGetFullAddress(false, false), out og, out formula))
                    {
                        // A deactivated cell reports its stored formula and is not parsed as a
                        // template.
                        FormulaContext = Context.DeactivatedEqualsFds;
                        DeactivatedEqualsFdsFormula = formula;
                        return true;
                    }
                    
                    GetCaratCodeFormula(inputMessage, ref caratCode, ref caratFormula, true);
                }
            }

            if (IsCaratEquals(ref caratCode, ref caratFormula))
                return true;

            if (IsCaratPercent(ref caratCode, ref caratFormula))
                return true;

            return false;
        }

        /// <summary>
        /// Returns true only when at least one section is an =FDS section and the first =FDS
        /// section parses. Any exception is logged and also gives false.
        /// </summary>
        private bool TryParseAsEqualsFds()
        {
            try
            {
                List<ExcelFormulaSection> formulaSections;
                // A failed, null or empty split rejects the =FDS path.
                if (!ExcelFormulaSplitter.SplitEqualsFdsCodes(SelectionFormula, _cell, 1, out formulaSections, CellReferences) ||
                    formulaSections == null || formulaSections.Count == 0)
                    return false;

                var foundEqualsFds = false;
                // is any section an equals fds
                foreach (var formulaSection in formulaSections)
                {
                    if (formulaSection is EqualsFdsExcelFormulaSection)
                    {
                        foundEqualsFds = true;
                        break;
                    }
                }

                if (!foundEqualsFds)
                    return false;

                // Reset here because text sections and CopyEqFdsParserResults both append to these
                // strings.
                FqlFormula = "";
                FqlFormulaForDisplay = "";

                // Once this is set, the loop breaks at the start of the next iteration if a first
                // =FDS section exists. Until one exists, the loop keeps scanning for it.
                var stopUsingSections = false;
                EqualsFdsExcelFormulaSection firstEqualsFdsSection = null;
                // Example with sections [=FDS A, text T, =FDS B]. A parses and its FQL starts the
                // result, and T appends its evaluated text. If B matches A's settings, B's FQL is
                // appended, giving A+T+B. If it does not, stopUsingSections is set and after the
                // loop the result is replaced by A's FQL alone.
                foreach (var formulaSection in formulaSections)
                {
                    if (stopUsingSections && firstEqualsFdsSection != null)
                        break;

                    var excelFormulaSection = formulaSection as EqualsFdsExcelFormulaSection;
                    if (excelFormulaSection != null)
                    {
                        // attempt to parse the formula
                        if (excelFormulaSection.ParseFormula())
                        {
                            // if we couldn't parse it then none will parse
                            if (firstEqualsFdsSection == null)
                            {
                                // appendFql is true here so that text appended by earlier text
                                // sections is kept.
                                CopyEqFdsParserResults(excelFormulaSection, true);
                                firstEqualsFdsSection = excelFormulaSection;
                            }
                            else
                            {
                                // if we could parse it, but it is something that changes the functionality then we stop using the other sections
                                if (!CanMergeFdsResults(excelFormulaSection))
                                {
                                    // continue skips the rest of this iteration, and the check at
                                    // the top of the next iteration then breaks.
                                    stopUsingSections = true;
                                    continue;
                                }
                                // concat the fql for us
                                FqlFormula += excelFormulaSection.FqlFormula;
                                // concat the fql for display for us
                                FqlFormulaForDisplay += excelFormulaSection.FqlFormulaForDisplay;
                            }
                        }
                        // if this is already set then set stop using everything else
                        else if (firstEqualsFdsSection != null)
                            stopUsingSections = true;
                        // return false if the first piece is not parseable
                        else
                            return false;
                    }

                    var excelTextSection = formulaSection as TextExcelFormulaSection;
                    if (excelTextSection != null)
                    {
                        string newFqlFormula;
                        // protect against an error in function parsing
                        if (!excelTextSection.TryEvaluateFunctions(out newFqlFormula, CellReferences))
                        {
                            // A text section that fails to evaluate ends merging in the same way
                            // as an incompatible =FDS section.
                            stopUsingSections = true;
                        }
                        else
                        {
                            // we should never end up here unless the expression has been : equals something else before
                            FqlFormula += newFqlFormula;
                            FqlFormulaForDisplay += newFqlFormula;
                        }
                    }
                }

                // When merging stopped, only the first =FDS section's FQL is kept and replaces the
                // concatenation built so far. IsPartOfExpression is set only here, and is true
                // when the split produced more than one section.
                if (stopUsingSections)
                {
                    if (firstEqualsFdsSection == null)
                        return false;
                    IsPartOfExpression = formulaSections.Count > 1;
                    CopyEqFdsParserResults(firstEqualsFdsSection, false);
                }
                // add cell references used
                foreach (var excelFormulaSection in formulaSections)
                {
                    var formulaSection = excelFormulaSection as EqualsFdsExcelFormulaSection;
                    if (formulaSection != null)
                    {
                        foreach (var cellReference in formulaSection.CellReferences)
                            CellReferences[cellReference.Key] = cellReference.Value;
                    }
                }

                FormulaContext = Context.EqualsFds;
                // the test for InputsContainNow is heavy, 500ms, and for most of the selected expressions, this result is useless and
                // will not be used in sheet audit (over xmlrpc). We can incur performance improvement by avoding running this test for each cell
                HasNowDerivedInputs = TestForNowDerivedInputs();

                return true;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return false;
            }

        }

        /// <summary>
        /// The conditions are checked left to right and stop at the first false one. The formula
        /// scan therefore runs only when the value string equals the fixed code and the cell's
        /// Value is an int. Any exception, including one from a null SelectionValue, gives false.
        /// </summary>
        private bool TestForNowDerivedInputs()
        {
            try
            {
                return SelectionValue.Equals("-2146826273") && _cell.Value is int && ExcelNowHandler.ParseForDayValue(FqlFormula);

            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
                return false;
            }
        }

        /// <summary>
        /// Scalar settings are overwritten from the section. IsArray can only be turned on, and
        /// each array offset is taken from the section only while it is still zero. Example:
        /// current offsets (2, 0) and section offsets (5, 3) give (2, 3).
        /// </summary>
        private void CopyEqFdsParserResults(EqualsFdsExcelFormulaSection parser, bool appendFql)
        {
            IsRow = parser.IsRow;
            IsFdsLive = parser.IsFdsLive;
            Symbol = parser.Symbol;
            NaMode = parser.NaMode;
            CustomNa = parser.CustomNa;
            if (parser.IsArray)
                IsArray = true;
            if (ArrayRowOffset == 0)
                ArrayRowOffset = parser.ArrayRowOffset;
            if (ArrayColumnOffset == 0)
                ArrayColumnOffset = parser.ArrayColumnOffset;
            RetryReferenceEvaluation = parser.RetryReferenceEvaluation;

            // The first section appends so that earlier text stays. The fallback after a stop
            // replaces the strings.
            if (appendFql)
            {
                FqlFormula += parser.FqlFormula;
                FqlFormulaForDisplay += parser.FqlFormulaForDisplay;
            }
            else
            {
                FqlFormula = parser.FqlFormula;
                FqlFormulaForDisplay = parser.FqlFormulaForDisplay;
            }
        }

        /// <summary>
        /// Two sections merge only if every setting matches. The array offsets must match only when
        /// both sides are arrays. Example: this parser is an array at (0, 2) and the section is an
        /// array at (0, 3), so they cannot merge. If either side is not an array, the offsets are
        /// ignored.
        /// </summary>
        private bool CanMergeFdsResults(EqualsFdsExcelFormulaSection parser)
        {
            var arraysMatch = (ArrayColumnOffset == parser.ArrayColumnOffset && ArrayRowOffset == parser.ArrayRowOffset) || (!IsArray || !parser.IsArray);
            return IsRow == parser.IsRow && IsFdsLive == parser.IsFdsLive &&
                Symbol == parser.Symbol && NaMode == parser.NaMode && arraysMatch && CustomNa == parser.CustomNa;
        }

        /// <summary>
        /// Turns an FQL string into plain text. It tokenizes the string as an Excel formula,
        /// replaces range tokens with cell contents and drops concatenation operators. Example:
        /// with A1 showing X and B1 showing Y, A1&amp;B1 becomes XY. A range that GetRange cannot
        /// resolve, or whose Text is not a string, stays as its reference text. Any exception
        /// returns the input unchanged.
        /// </summary>
        public static string ResolveReferencesAndConcatenation(string fqlFormula, bool isFqlValue, Dictionary<string, CellReferenceValue> cellReferences)
        {
            try
            {
                // The leading = makes the tokenizer treat the text as a formula.
                var formula = new ExcelFormula(fqlFormula.Insert(0, "="));
                var sb = new StringBuilder();
                foreach (var token in formula)
                {
                    if (token.Subtype == ExcelFormulaTokenSubtype.Range)
                    {
                        var range = Globals.ExcelApplication.GetRange(token.Value);
                        string resolvedText;
                        if (range != null && range.Text is String)
                        {
                            // isFqlValue selects the underlying Value2 over the displayed Text.
                            resolvedText = isFqlValue ? Convert.ToString((object)range.Value2) : range.Text.ToString();
                            // The first value recorded for a reference is kept, and later tokens
                            // with the same reference do not overwrite it.
                            if (!cellReferences.ContainsKey(token.Value))
                                cellReferences[token.Value] = new CellReferenceValue(Convert.ToString((object)range.Value2), range.Text.ToString());
                        }
                        else
                            resolvedText = token.Value;
                        sb.Append(resolvedText);
                    }
                    else if (token.Subtype != ExcelFormulaTokenSubtype.Concatenation)
                        sb.Append(token.Value);
                }

                return sb.ToString();

            }
            catch (Exception ex)
            {
                TPLogger.Error("Error resolving references for " + fqlFormula, ex);
                return fqlFormula;
            }
        }
    }
}
