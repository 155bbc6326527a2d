/*
 * Parses an active-field formula string of the form <!identifier^=code flags!> into the properties
 * of an OutputFormula. The public constructor runs TryParseActiveField and calls Invalidate when
 * it returns false, whether because the text did not match or because an exception was thrown
 * partway through. A $-prefixed identifier and every <$name$> token in the code are resolved
 * through the shared reference manager, while RawFql keeps the code as written. Optional trailing
 * flags set the blank-or-zero handling, the row or column orientation and the number format.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

using BelreVo.Utilities.Office.ReferenceManagerWrapper;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class ActiveFieldOutputFormula : OutputFormula
    {
        /// <summary>
        /// Groups: 1 leading space, 2 identifier (greedy, so it runs to the last ^=), 3 code (lazy,
        /// so the flags that follow are captured separately), 4 B/Z flag, 5 R/C flag, 6 FORMAT
        /// clause, 7 trailing space. Flags must appear in this order, each preceded by one
        /// whitespace character. Example: &lt;!X^=PRICE Z R FORMAT:0.00!&gt; gives identifier X,
        /// code PRICE and the flags " Z", " R" and " FORMAT:0.00".
        /// </summary>
        private static Regex _formulaParseRegex = new Regex(@"^(\s*)<!(.*)\^=(.+?)(\s[BZ])?(\s[RC])?(\sFORMAT:.+)?!>(\s*)$", RegexOptions.IgnoreCase);

        /// <summary>
        /// Field initialisers run before the constructor body, so TryParseActiveField can already
        /// use this.
        /// </summary>
        private readonly IReferenceManagerWrapper _referenceManagerWrapper = ReferenceManager.GetSingleton();

        /// <summary>
        /// Only derived classes can call this, and it parses nothing.
        /// </summary>
        protected ActiveFieldOutputFormula()
            : base()
        {}

        public ActiveFieldOutputFormula(string formulaString)
        {
            if (TryParseActiveField(formulaString))
            {
                return;
            }
            this.Invalidate("No ActiveField FQL code found in formula");
        }

        private bool TryParseActiveField(string formulaString)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(formulaString))
                {
                    return false;
                }
                Match m = _formulaParseRegex.Match(formulaString);
                // A successful match always has eight groups (group 0 plus seven), so the count
                // test only rejects a failed match.
                if ((m) == null || !(m.Success) || (m.Groups) == null || m.Groups.Count < 7) return false;
                // <!IDENTIFIER=FQL CODE!>
                Group identMatch = m.Groups[2];
                Group fqlMatch = m.Groups[3];
                Group blankzeroMatch = m.Groups[4];
                Group axisMatch = m.Groups[5];
                Group formatMatch = m.Groups[6];
                this.Identifier = identMatch.Value;
                // Only $name with a known reference name is replaced by that reference's value. An
                // unknown name, or a lone "$", is kept as written, dollar sign included.
                if ((!string.IsNullOrEmpty(this.Identifier)) && this.Identifier.Length > 1 && this.Identifier.Substring(0, 1) == "$")
                {
                    var refName = this.Identifier.Substring(1, this.Identifier.Length - 1);
                    if (this._referenceManagerWrapper.Singleton.IsReferenceName(refName))
                    {
                        this.Identifier = this._referenceManagerWrapper.Singleton.GetReferenceValue(refName);
                        this.IdentifierArgument.Type = ReferenceableArgument.ArgumentType.Reference;
                        this.IdentifierArgument.Reference = refName;
                    }
                }
                this.Fql = fqlMatch.Value;
                var referenceNames = this._referenceManagerWrapper.Singleton.GetAllReferenceNames();
                if (referenceNames != null)
                {
                    foreach (var refName in referenceNames)
                    {
                        // Each <$name$> token is replaced by the reference's value, matched
                        // without regard to case. The search resumes after each inserted value,
                        // so a value that itself contains the token is not replaced again.
                        var original = "<$" + refName + "$>";
                        int position = this.Fql.IndexOf(original, StringComparison.OrdinalIgnoreCase);
                        while (position >= 0) {
                            this.Fql = this.Fql.Remove(position, original.Length);
                            var value = this._referenceManagerWrapper.Singleton.GetReferenceValue(refName);
                            this.Fql = this.Fql.Insert(position, value);
                            position = this.Fql.IndexOf(original, position + value.Length, StringComparison.OrdinalIgnoreCase);
                        }
                    }
                }
                // RawFql keeps the code as matched, before the token substitution above.
                this.RawFql = fqlMatch.Value; ;
                string blankAndZero = "";
                if (!string.IsNullOrEmpty(blankzeroMatch.Value))
                {
                    blankAndZero = blankzeroMatch.Value.Trim().ToUpperInvariant();
                }
                // The flag is trimmed and upper-cased, so " z" also selects Zero; with no flag the
                // value is Default.
                if (blankAndZero == "B")
                {
                    this.NaValue = OutputFormula.NaValueType.Blank;
                }
                else
                {
                    if (blankAndZero == "Z")
                    {
                        this.NaValue = OutputFormula.NaValueType.Zero;
                    }
                    else
                    {
                        this.NaValue = OutputFormula.NaValueType.Default;
                    }
                }
                string axis = "";
                if (!string.IsNullOrEmpty(axisMatch.Value))
                {
                    axis = axisMatch.Value.Trim().ToUpperInvariant();
                }
                // Anything other than "R", including no flag, means column.
                this.Orientation = axis == "R" ? OutputFormula.OrientationType.Row : OutputFormula.OrientationType.Column;
                string format = formatMatch.Value;

                if (!string.IsNullOrEmpty(format))
                {
                    // For the example above this turns " FORMAT:0.00" into "0.00", and when there
                    // is no clause the format falls back to "General".
                    format = format.Replace(" FORMAT:", "");
                }
                if (string.IsNullOrEmpty(format))
                {
                    format = "General";
                }
                this.FormatString = format;
                // IsValid and the output type are set only after every other field has been
                // filled.
                this.IsValid = true;
                this.Output = OutputType.ActiveField;
                return true;
            }
            catch (Exception ex)
            {
                // The exception is logged and reported as a failed parse, so the constructor
                // invalidates the formula. Fields set before the failure keep their values.
                TPLogger.Error(ex);
            }
            return false;
        }
    }
}
