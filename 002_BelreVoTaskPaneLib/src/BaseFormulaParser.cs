using System;
using System.Collections.Generic;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Base for parsers of the formula in the selected cell. Subclasses read SelectionFormula and
    /// SelectionValue in Parse and fill in the other properties.
    /// </summary>
    public abstract class BaseFormulaParser
    {
        #region Construction and Destruction
        public BaseFormulaParser()
        {
            // The listed strings start empty, not null, so IsCustomNa and similar checks work
            // before Parse runs. DeactivatedEqualsFdsFormula, DataItemMessage, CustomFormat and
            // RawFormula stay null.
            try
            {
                // Populate the formula/symbol from the selection
                SelectionValue = Symbol = SelectionFormula = FqlFormulaForDisplay = FqlFormula = NaMode = CustomNa = string.Empty;
                // Uninitialized means not parsed yet. Unknown is a result that Parse can assign.
                FormulaContext = Context.Uninitialized;
                ReferencesUsed = new List<DetailReference>();

                // Pre-fetch app availability so that it is available on retry
                var avail = AppDependentObjectFactory.IsAppAvailable;
            }
            catch (Exception ex)
            {
                // The constructor never throws; a failure leaves whatever was already assigned.
                TPLogger.Error(ex);
            }
        }
        #endregion

        public enum Context
        {
            Uninitialized,
            Unknown,
            EqualsFds,
            Cydadex,
            DownloadingTemplate,
            DownloadingData,
            ScreeningTemplate,
            ScreeningData,
            DeactivatedEqualsFds,
            ActiveField,
            // The detail pane's names: FQL and screening formulas, deactivated ALVATEC codes and
            // company information, which this version's parsers do not set, and the contexts
            // they set under other names.
            AuditableFormulaFql,
            AuditableFormulaScreening,
            DeactivatedAlvatec,
            CompanyInformation,
            None = Uninitialized,
            AuditableFormula = EqualsFds,
            DynamicArray = Cydadex,
            DeactivatedEqualsAlvatec = DeactivatedEqualsFds,
        }

        #region Public Properties
        public string Symbol { get; protected set; }
        public string SelectionValue { get; protected set; }
        public string SelectionFormula { get; set; }
        public Context FormulaContext { get; protected set; }
        public string FqlFormula { get; protected set; }
        public string FqlFormulaForDisplay { get; protected set; }
        public string DeactivatedEqualsFdsFormula { get; protected set; }
        public string NaMode { get; protected set; }
        public string CustomNa { get; protected set; }
        public bool IsRow { get; protected set; }
        public bool IsArray { get; protected set; }
        public int ArrayRowOffset { get; protected set; }
        public int ArrayColumnOffset { get; protected set; }
        public bool IsFdsLive { get; protected set; }
        public bool IsPartOfExpression { get; protected set; }
        public virtual bool IsValid { get; protected set; }
        public List<DetailReference> ReferencesUsed { get; protected set; }
        public bool RetryReferenceEvaluation { get; protected set; }
        public string DataItemMessage { get; protected set; }
        public string CustomFormat { get; protected set; }
        
        /// <summary>
        /// Here for Label mode. Raw value of currently selected cell.
        /// Basically what the caret-value is
        /// </summary>
        public string RawFormula { get; protected set; }
        #endregion

        #region Method       

        /// <summary>
        /// Indicates if the current value represents an NA value
        /// </summary>
        /// <returns></returns>
        public bool IsCustomNa
        {
            // NaMode "B" matches only an empty value, and "C" matches only an exact,
            // case-sensitive match with CustomNa. "Z" and "N" match only the literal "0", so "0.0"
            // is not an NA.
            get
            {
                // Nothing to check if there is no 1st arg
                if (string.IsNullOrEmpty(NaMode))
                {
                    return false;
                }

                switch (NaMode)
                {
                    case "B":
                        return (SelectionValue == string.Empty);
                    case "C":
                        return (SelectionValue == CustomNa);
                    case "Z":
                    case "N":
                        return (SelectionValue == "0");
                    default:
                        // This is logged on every read of the property, and the result is false.
                        TPLogger.Error($"Unrecognized =FDS NA mode: {NaMode}");
                        break;
                }

                return false;
            }
        }

        protected abstract void Parse();

        /// <summary>
        /// Sets only these four inputs before Parse. Other properties keep values from any earlier
        /// parse, and exceptions are logged, not thrown.
        /// </summary>
        public void DoTest(string formula, string value, int rowOffset, int columnOffset)
        {
            try
            {
                SelectionFormula = formula;
                SelectionValue = value;
                ArrayRowOffset = rowOffset;
                ArrayColumnOffset = columnOffset;
                Parse();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
        #endregion

        #region Methods for determining referenced symbol and formula
        /// <summary>
        /// Returns the referenced symbol and formula from a value beginning with ^
        /// </summary>
        /// <param name="value">string The raw value beginning with ^</param>
        /// <param name="formula">string out param: The conception of a valid formula here is that it begins with or contains
        /// any character from the lists of ^ or examples except for = and %</param>
        /// <param name="symbol">string out param: Everything to the left of ^</param>
        protected void GetCaratCodeFormula(string value, ref string formula, ref string symbol, bool refreshed = false)
        {
            // Splits at the first ^, which must be followed by at least one character. For
            // example, "IBM ^=P_PRICE" gives symbol "IBM" and formula "=P_PRICE". With no ^, or a
            // ^ only at the end, formula, symbol and DataItemMessage are left unchanged.
            var caratIndex = value.IndexOf('^');
            if (caratIndex >= 0 && caratIndex < (value.Length - 1))
            {
                symbol = value.Substring(0, caratIndex).Trim();
                formula = value.Substring(caratIndex + 1).Trim();
                // The refreshed flag only selects which message the user sees.
                DataItemMessage = refreshed
                    ? "We are working on displaying detail in the Sidebar for this formula in a future BelreVo version. If " +
                      "the data contains a hyperlink, click on it to see a breakdown of the value and/or a link to the " +
                      "source document."
                    : "To view additional information about this formula, please refresh it via the BelreVo menu. If the " +
                      "refreshed value contains a hyperlink, click on it to see a breakdown of the value and/or a link to " +
                      "the source document.";
            }
        }

        /// <summary>
        /// Determines if the ^ code is FDS Download % screening formula
        /// </summary>
        /// <param name="formula"></param>
        /// <param name="symbol"></param>
        /// <returns></returns>
        protected bool IsCaratPercent(ref string formula, ref string symbol)
        {
            // The leading % is kept and the text is uppercased: "%p_price" becomes "%P_PRICE". The
            // formula and symbol arguments are read but not changed.
            if (formula.StartsWith("%"))
            {
                FqlFormula = formula.ToUpper();
                Symbol = symbol;
                FormulaContext = Context.ScreeningTemplate;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Determines if the ^ code is FDS Download = formula
        /// </summary>
        /// <param name="formula"></param>
        /// <param name="symbol"></param>
        /// <returns></returns>
        protected bool IsCaratEquals(ref string formula, ref string symbol)
        {
            if (formula.StartsWith("="))
            {
                // The = and any spaces after it are dropped before uppercasing: "= p_price"
                // becomes "P_PRICE".
                FqlFormula = formula.Substring(1).TrimStart().ToUpper();
                Symbol = symbol;
                FormulaContext = Context.DownloadingTemplate;
                return true;
            }
            return false;
        }
        #endregion
    }
}
