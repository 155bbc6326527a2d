/*
 * Turns an online-ready formula string into a formula name, an ordered list of text arguments and
 * an optional trailing attribute, then links the cell references of the matching Excel formula
 * back onto those arguments. The constructor strips trailing flags with CleanFqlString, splits off
 * the attribute and hands the rest to FormulaFactory for parsing. ToSourcedString rebuilds the
 * text as NAME(arg,arg) with each argument recorded as a node. ProcessReferences walks that text
 * alongside the reference tokens, so it relies on ExcelFql, which only the string constructor
 * sets, and on ArgumentList.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class FqlFormula
    {
        private List<FormulaCommand> _commandList;
        public List<FormulaCommand> CommandList
        {
            // The getter creates an empty list on first read, and again after null is assigned, so
            // readers never get null.
            get { return _commandList ?? (_commandList = new List<FormulaCommand>()); }
            set { _commandList = value; }
        }
        /// <summary>
        /// Set only by the string constructor and null after the parameterless one;
        /// ProcessReferences searches it for reference text.
        /// </summary>
        public string ExcelFql { get; private set; }

        public FqlFormula()
        { }

        public FqlFormula(string onlineReadyFql, string excelFql, bool isScreening)
        {
            try
            {
                ExcelFql = excelFql;
                OutputFormula.OrientationType orientation;
                OutputFormula.NaValueType naValue;
                // A null input comes back null from CleanFqlString, so the LastIndexOf call below
                // throws and the catch leaves IsValid false.
                onlineReadyFql = CleanFqlString(onlineReadyFql, out orientation, out naValue);

                // now check for a ".data_item" at the end of the formula
                int indexOfPeriod = onlineReadyFql.LastIndexOf('.');
                int indexOfEndParen = onlineReadyFql.LastIndexOf(')');
                // The period must sit right after the last ')': in FF_X(0).VALUE the '.' is at 7
                // and ')' at 6, giving Attribute VALUE and formula FF_X(0). A '.' inside the
                // arguments does not qualify, and with no ')' at all only a '.' at index 0
                // matches.
                if (indexOfPeriod != -1 && indexOfPeriod == (indexOfEndParen + 1))
                {
                    // found. we'll need to pull the attribute out of the formula.
                    Attribute = onlineReadyFql.Substring(indexOfPeriod + 1);
                    onlineReadyFql = onlineReadyFql.Substring(0, indexOfPeriod);
                }

                ParsedFormula parsedFormula = FormulaFactory.ParseFormula(onlineReadyFql, isScreening);
                // IsHidden and CommandList are copied even when the parse fails, so callers can
                // still read them on an invalid formula.
                IsHidden = parsedFormula.IsHidden;
                CommandList = parsedFormula.CommandList;
                
                // On an invalid parse FormulaName and ArgumentList stay unset, so ToSourcedString
                // then yields only "()".
                if (!parsedFormula.IsValid)
                {
                    IsValid = false;
                    return;
                }

                // build our ArgumentList and set it in the reference object
                FormulaName = parsedFormula.FormName;
                ShouldCompareOutputToInput = parsedFormula.VerifyOutputAgainstInput;
                // Each parsed parameter becomes a Text argument, in parameter order, keeping both
                // its original and processed value; ProcessReferences later retypes those that
                // hold references.
                ArgumentList = new List<FqlArgument>();
                if (parsedFormula.ParameterList != null)
                {
                    foreach (Parameter param in parsedFormula.ParameterList)
                    {
                        FqlArgument arg = new FqlArgument();
                        ArgumentList.Add(arg);
                        arg.Type = ReferenceableArgument.ArgumentType.Text;
                        arg.Value = param.OriginalValue;
                        arg.ProcessedValue = param.ProcessedValue;
                    }
                }

                IsValid = true;
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
                IsValid = false;
            }

        }

        /// <summary>
        /// Splits trailing flags off a formula: an optional space plus N, B or Z picks the NA
        /// value, then an optional space plus R picks horizontal orientation, all case-insensitive.
        /// For "P(0) b r" the result is "P(0)" with Blank and Horizontal. With no match or on an
        /// exception the input comes back unchanged with Default and Vertical; an empty string
        /// never matches, since group 1 needs at least one character.
        /// </summary>
        public static string CleanFqlString(string input, out OutputFormula.OrientationType orientation, out OutputFormula.NaValueType naValue)
        {
            try
            {
                string tmpString;
                // Because group 1 is lazy, the flag groups and the trailing-whitespace group 4
                // claim whatever they can match at the end of the string.
                Regex regex = new Regex(@"^(.+?)(\s[NBZ])?(\s[R])?(\s*)?$", RegexOptions.IgnoreCase);
                Match match = regex.Match(input);
                if (match.Success && match.Groups.Count >= 5)
                {
                    var g1 = match.Groups[1];
                    var g2 = match.Groups[2];
                    var g3 = match.Groups[3];
                    var g4 = match.Groups[4];

                    tmpString = "";
                    if (!string.IsNullOrEmpty(g2.Value))
                    {
                        tmpString = g2.Value.Trim().ToUpperInvariant();
                    }
                    if (tmpString == "B")
                    {
                        naValue = OutputFormula.NaValueType.Blank;
                    }
                    else if (tmpString == "Z")
                    {
                        naValue = OutputFormula.NaValueType.Zero;
                    }
                    else if (tmpString == "N")
                    {
                        naValue = OutputFormula.NaValueType.Nothing;
                    }
                    else
                    {
                        naValue = OutputFormula.NaValueType.Default;
                    }

                    tmpString = "";
                    if (!string.IsNullOrEmpty(g3.Value))
                    {
                        tmpString = g3.Value.Trim().ToUpperInvariant();
                    }
                    if (tmpString == "R")
                    {
                        orientation = OutputFormula.OrientationType.Horizontal;
                    }
                    else
                    {
                        orientation = OutputFormula.OrientationType.Vertical;
                    }

                    tmpString = "";
                    if (g1 != null)
                    {
                        tmpString = g1.Value;
                    }

                    // if the last term is not a B, Z, or R, and it's separated by a space (i.e. there is no paren before it, like "FROZEN P_PERIOD(-3,0,FQ_3)FQ ), 
                    // then it should also be considered part of formula.
                    if ((string.IsNullOrEmpty(g2.Value)) && (string.IsNullOrEmpty(g3.Value)) && (!string.IsNullOrEmpty(g4.Value)))
                    {
                        // Group 4 holds only trailing whitespace, so this keeps the input's
                        // trailing spaces when no flag was found; with a flag they are dropped, so
                        // "P(0)  " stays as it is but "P(0) B " becomes "P(0)".
                        tmpString += g4.Value;
                    }

                    return tmpString;
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            // Reached when the regex does not match or throws; a null input throws inside Match
            // and comes back as null here.
            naValue = OutputFormula.NaValueType.Default;
            orientation = OutputFormula.OrientationType.Vertical;
            return input;
        }

        /// <summary>
        /// An ordered list of parameters to the formula
        /// </summary>
        public List<FqlArgument> ArgumentList { get; set; }

        /// <summary>
        /// The name of the formula
        /// </summary>
        public string FormulaName { get; set; }

        /// <summary>
        /// A formula attribute, if one was supplied.  Like this allsec_2003.INCOME_AF.  INCOME_AF would be the attribute.  
        /// Usually null if no attribute supplied
        /// </summary>
        public string Attribute { get; set; }

        /// <summary>
        /// True only after the string constructor parses successfully without an exception; false
        /// after the parameterless constructor.
        /// </summary>
        public bool IsValid { get; set; }

        public bool IsHidden { get; set; }

        public bool ShouldCompareOutputToInput { get; set; }

        public override string ToString()
        {
            return ToSourcedString().ToString();
        }

        public SourcedString ToSourcedString()
        {
            return ToSourcedString(null);
        }

        /// <summary>
        /// Appends NAME(, each argument with commas between them, then ), into ss or into a new
        /// buffer when ss is null. Text arguments become nodes that ProcessReferences later finds
        /// by text offset, and formula arguments recurse into their nested formula.
        /// </summary>
        public SourcedString ToSourcedString(SourcedString ss)
        {
            if (ss == null)
            {
                ss = new SourcedString();
            }

            ss.AddString(this.FormulaName + "(");

            if (this.ArgumentList != null)
            {
                for (int i = 0; i < this.ArgumentList.Count; i++)
                {
                    if (i > 0)
                    {
                        ss.AddString(",");
                    }
                    this.ArgumentList[i].ToSourcedString(ss);
                }
            }
            ss.AddString(")");
            return ss;
        }

        /// <summary>
        /// Matches the Excel formula's cell references to arguments and returns false when one
        /// cannot be placed. Pass one gives each argument a MixedReference: its text with
        /// referenced values turned back into reference text. Pass two walks the reference tokens,
        /// tracks the offset reached in the value form of the text, and marks the argument at that
        /// offset as Reference or TextWithReference. An exception in either pass is only logged;
        /// after one in pass two the method returns true.
        /// </summary>
        public bool ProcessReferences(ReferenceFormulaBreakdownBase fql)
        {
            SourcedString ss = this.ToSourcedString();
            string eqFqlTextRunSoFar = "";
            var processedTokens = new List<int>();

            try
            {
                // Working copy of the Excel formula in which each found reference is replaced by
                // its value, so that argument text, which carries values, can be located in it.
                var fqlTokenValues = ExcelFql.ToUpper();
                var refValueIndex = new Dictionary<int, string>();
                var concatIndicesBulk = new Dictionary<int, string>();

                foreach (var tk in fql.ReferenceTokens)
                {
                    if (tk.IsReference && tk.ReferenceValue != null && tk.Value != null)
                    {
                        string replaceString = string.Concat(fql.ReferenceOpen, tk.Value, fql.ReferenceClose);
                        // Only the first remaining occurrence is replaced, so a reference used
                        // twice is handled by two tokens in turn; k is an index into the partly
                        // replaced string, the same frame the argument search below uses.
                        int k = fqlTokenValues.IndexOf(replaceString, StringComparison.OrdinalIgnoreCase);
                        if (k >= 0)
                        {
                            fqlTokenValues = fqlTokenValues.Remove(k, replaceString.Length).Insert(k, tk.ReferenceValue.ToUpper());
                            concatIndicesBulk[k] = replaceString;
                            refValueIndex[k] = tk.ReferenceValue.ToUpper();
                        }
                    }
                }

                // Replace reference formulas with placeholder string '~'
                foreach (FqlArgument s in this.ArgumentList)
                {
                    // An argument whose text is not found keeps its MixedReference as it was and
                    // is not masked.
                    int indexOfParameter = fqlTokenValues.IndexOf(s.Value);
                    if (indexOfParameter >= 0)
                    {
                        var endIndexOfParameter = indexOfParameter + s.Value.Length;

                        // being lazy here, we know that 's' is a text (i.e. not a formula or a (ref.))
                        // thats why we do this.
                        s.MixedReference = s.Value;

                        // j is the net growth of MixedReference so far: with 1-character values
                        // for 6-character references at relative offsets 2 and 4, the first swap
                        // is at 2 and makes j 5, so the second lands at 4 + 5 = 9.
                        int j = 0; // keeps track of how the indices have changed as we replace (ref.) and reference names.
                        foreach (int concatKey in concatIndicesBulk.Keys) // the cell references are in order -- start index
                        {
                            if (concatKey >= indexOfParameter && concatKey < endIndexOfParameter)
                            {
                                // alter for difference in lengths of formula name from associated (ref.)/(match.)
                                var indexToReplaceAt = concatKey - indexOfParameter + j;

                                // If the slice would run past the end, the error is logged and
                                // Remove below then throws, so the catch ends pass one for the
                                // remaining arguments.
                                if (indexToReplaceAt + refValueIndex[concatKey].Length > s.MixedReference.Length)
                                {
                                    TPLogger.Error("String index/count out of bounds processing cell references for formula " + this.ExcelFql + " with index " + indexToReplaceAt + " and count " + refValueIndex[concatKey].Length);
                                }

                                s.MixedReference = s.MixedReference.Remove(indexToReplaceAt, refValueIndex[concatKey].Length);
                                s.MixedReference = s.MixedReference.Insert(indexToReplaceAt, concatIndicesBulk[concatKey]);

                                //increment for subsequent items because this will be the amount the index are shifted by
                                j += concatIndicesBulk[concatKey].Length - refValueIndex[concatKey].Length;
                            }
                        }

                        // Masking the matched span with '~' of the same length keeps later indices
                        // valid and stops a later argument with identical text from matching the
                        // same place.
                        fqlTokenValues = fqlTokenValues.Remove(indexOfParameter, s.Value.Length).Insert(indexOfParameter, new string('~', s.Value.Length));
                    }
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error("Could not populate MixedExcelReference fields", exception);
            }

            int outIndex = 0;
            try
            {
                foreach (ReferenceToken tk in fql.ReferenceTokens)
                {
                    // Simple case here, is a reference.
                    if (tk.IsReference)
                    {
                        // With no nodes, as for a formula with no parameters, an empty placeholder
                        // argument is inserted at the current offset and added to ArgumentList so
                        // the reference has an argument to attach to.
                        if (ss.Map.Count == 0)
                        {
                            FqlArgument placeholder = new FqlArgument { Value = "" };
                            ss.InsertPlaceholder(placeholder, eqFqlTextRunSoFar.Length);
                            this.ArgumentList.Add(placeholder);
                        }

                        FqlArgument argument = ss.NodeAtOrBefore(eqFqlTextRunSoFar.Length, ref outIndex) as FqlArgument;
                        if (argument == null)
                        {
                            return false;
                        }

                        // An argument containing '(' holds a reference inside larger text and may
                        // take several references; a bare argument may take only one, tracked by
                        // its outIndex in processedTokens.
                        if (argument.Value.Contains("("))
                        {
                            argument.Type = ReferenceableArgument.ArgumentType.TextWithReference;
                        }
                        else
                        {
                            // the same argument may not be referenced twice
                            if (processedTokens.Contains(outIndex))
                            {
                                return false;
                            }
                            processedTokens.Add(outIndex);
                            argument.Type = ReferenceableArgument.ArgumentType.Reference;
                        }

                        // For a TextWithReference argument each later reference overwrites
                        // Reference, so the last one remains.
                        argument.Reference = tk.Value;
                        // ReferenceValue is copied only when outIndex equals the offset reached so
                        // far, so when NodeAtOrBefore reports a different index the argument gets
                        // Reference alone.
                        if (eqFqlTextRunSoFar.Length == outIndex)
                        {
                            argument.ReferenceValue = tk.ReferenceValue;
                        }

                        // When the breakdown sets this flag, a token whose value equals its own
                        // name, ignoring case, fails the whole match.
                        if (fql.IsInvalidReferenceValueSetToReferenceName && string.Compare(tk.Value, tk.ReferenceValue, true) == 0)
                        {
                            return false;
                        }

                        // The running text grows by the value for references and by the raw text
                        // otherwise, so its length serves as an offset into ss.
                        eqFqlTextRunSoFar += tk.ReferenceValue;
                    }
                    else
                    {
                        eqFqlTextRunSoFar += tk.Value;
                    }
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error("Could not match cell references", exception);
            }

            return true;
        }
    }
}
