using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// This class offers functionality to parse strings for data related to active fields. Call ParseInput to parse
    /// a string, and check the parsed properties afterwards
    ///
    /// For general APW formulas there is FormulaParser
    /// </summary>
    public class ActiveFieldFormulaParser : BaseFormulaParser
    {
        /// <summary>
        /// Holds the same text as SelectionFormula, captured from the selection.
        /// </summary>
        private string _parseText;

        /// <summary>
        /// The reference manager singleton is fetched during field initialization. Every new
        /// instance therefore pays that connection cost, even the parameterless one.
        /// </summary>
        private readonly IReferenceManagerWrapper _referenceManagerWrapper = ReferenceManager.GetSingleton();

        public ActiveFieldFormulaParser()
            : this(null)
        {
        }

        /// <summary>
        /// Interface with an IActiveFieldSelection. This class uses the referece manager to parse the formulae,
        /// connecting with the ReferenceManager is a thread-blocking activity, so be strategic about when
        /// to create these classes. 
        /// </summary>
        /// <param name="inputSelection">The input selection info.</param>
        public ActiveFieldFormulaParser(IActiveFieldSelection inputSelection)
        {
            try
            {
                // A null selection leaves every property unset and skips Parse, so IsValid stays
                // false.
                if (inputSelection == null)
                {
                    return;
                }

                _parseText = inputSelection.Formula;
                SelectionFormula = _parseText;
                SelectionValue = inputSelection.Value;
                CustomFormat = inputSelection.Format;
                RawFormula = inputSelection.Syntax;
                Parse();
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
        }

        /// <summary>
        /// Process an ActiveFieldSelectionInfo
        /// </summary>
        protected override sealed void Parse()
        {
            if (TryParseAsActiveField())
            {
                IsValid = true;
            }
        }

        /// <summary>
        /// Parse an input as an Active Field symbol=formula
        /// </summary>
        protected bool TryParseAsActiveField()
        {
            if (string.IsNullOrWhiteSpace(SelectionFormula))
            {
                return false;
            }

            var textTrimmed = SelectionFormula.Trim();

            // Everything after the first "FORMAT:" becomes CustomFormat and overrides the
            // selection's Format. The 7 is the length of "FORMAT:", so "x FORMAT:0.00" gives
            // "0.00". The marker and its text stay in textTrimmed.
            if (textTrimmed.Contains("FORMAT:"))
            {
                CustomFormat = textTrimmed.Substring(textTrimmed.IndexOf("FORMAT:") + 7, textTrimmed.Length - (textTrimmed.IndexOf("FORMAT:") + 7));
            }

            // Strips a trailing two-character " Z" or " B" suffix before splitting symbol and
            // formula.
            if (textTrimmed.EndsWith(" Z") || textTrimmed.EndsWith(" B"))
            {
                textTrimmed = textTrimmed.Substring(0, textTrimmed.Length - 2);
            }
            
            var symb = "";
            var form = "";
            GetCaratCodeFormula(textTrimmed, ref form, ref symb, false);
                        
            if (IsCaratEquals(ref form, ref symb))
            {
                FormulaContext = Context.ActiveField;
                ExtractAndReplaceReferences(ref form, ref symb);
                // Drops the first character of the formula, then trims and upper-cases the rest.
                FqlFormula = form.Substring(1).TrimStart().ToUpper();
                Symbol = symb;
                return true;
             }
            return false;
        }

        /// <summary>
        /// Find any reference strings and replace the references with their current values.
        /// </summary>
        /// <param name="formula">The formula.</param>
        /// <param name="symbol">The symbol.</param>
        private void ExtractAndReplaceReferences(ref string formula, ref string symbol)
        {
            var allNames = _referenceManagerWrapper.Singleton.GetAllReferenceNames();

            //make sure that longer names are placed before shorter names for proper replacement
            allNames.Sort((lhs, rhs) => lhs == null && rhs == null ? 0 : lhs == null ? 1 : rhs == null ? -1 : lhs.Length > rhs.Length ? -1 : rhs.Length > lhs.Length ? 1 : 0);
            foreach (var refName in allNames)
            {
                //check for escaped references first. i.e. <$ref$>
                var escapedRefString = "<$" + refName + "$>";
                // Escaped forms go first. If they didn't, "$name" would match inside "<$name$>"
                // and leave "<" and "$>" in the text.
                symbol = ResolveAllReferences(symbol, escapedRefString, refName);

                var refString = "$" + refName;
                symbol = ResolveAllReferences(symbol, refString, refName);
                
                formula = ResolveAllReferences(formula, escapedRefString, refName);

                formula = ResolveAllReferences(formula, refString, refName);
            }
        }

        // Each search resumes after the value put in, so a value that holds the reference is not
        // replaced again.
        private string ResolveAllReferences(string baseString, string referenceString, string referenceName)
        {
            var start = baseString.IndexOf(referenceString, StringComparison.OrdinalIgnoreCase);
            while (start >= 0)
            {
                var length = baseString.Length;
                baseString = ResolveAndNoteReference(baseString, start, referenceString, referenceName);
                start = baseString.IndexOf(referenceString, start + referenceString.Length + baseString.Length - length, StringComparison.OrdinalIgnoreCase);
            }
            return baseString;
        }

        private string ResolveAndNoteReference(string baseString, int indexInString, string referenceString, string referenceName)
        {
            baseString = baseString.Remove(indexInString, referenceString.Count());
            var refValue = _referenceManagerWrapper.Singleton.GetReferenceValue(referenceName);
            baseString = baseString.Insert(indexInString, refValue);

            // Each name is recorded once, with the value from its first resolution.
            if (ReferencesUsed.Any(referenceVal => referenceVal.Name == referenceName))
                return baseString;

            ReferencesUsed.Add(new DetailReference
            {
                Name = referenceName,
                Value = refValue
            });
            return baseString;
        }
    }
}
