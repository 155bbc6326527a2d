/*
 * Tracks a selection of output formulas for metadata lookup and builds report formulas labeled
 * from that metadata. Initialize wraps each formula in a FormulaState keyed by its sorted FQL code
 * names and sorts the list by that key; FetchMetadata sends this object to the remote service and
 * pairs the returned metadata with the states by position, and GetFormulaMetadata finds a
 * formula's entry by exact output or by key. Initialize must run before those two, which read
 * ls_formulaState. Metadata.NewFormula turns an output formula plus its metadata into a
 * Data.Formula.
 */
using BelreVo.QRLib.UI.Controls;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Service;
using static BelreVo.TaskPane.Widgets.Output;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;
using Formula = BelreVo.TaskPane.Widgets.Output.Formula;
using Identifier = BelreVo.QRLib.Data.Identifier;

namespace BelreVo.QRLib.UI
{
    class FormulaSelectionState
    {
        public string caller { get; set; }

        public FormulaSelectionState()
        {
            caller = "";
        }
        public FormulaSelectionState(string caller_)
        {
            caller = caller_;
        }

        /// <summary>
        /// Server-provided description of how to label formulas, deserialized from JSON;
        /// relativeSettings is filled by FetchMetadata.
        /// </summary>
        public class Metadata
        {
            /// <summary>
            /// One placeholder in a label pattern: keyword is the text replaced, prefix goes before
            /// the value, and a value equal to defaultValue counts as empty. The included and
            /// excluded lists filter on the argument's output value.
            /// </summary>
            public class Arg
            {
                public string keyword = "";
                public List<string> ls_includedKeyword;
                public List<string> ls_excludedKeyword;

                public string defaultValue = "";
                public string prefix = "";
                public Dictionary<string, string> values;

                /// <summary>
                /// fqlIdx picks the FQL code; argIdx picks its argument, or -1 for the code's
                /// description and -2 for the relative identifier's description; the display range
                /// selects display arguments joined into the value.
                /// </summary>
                public int fqlIdx;
                public int argIdx;
                public int argDisplayIdxMin;
                public int argDisplayIdxMax;
            }

            public class Formula
            {
                public string format = "";
                public string labelPattern = "";
                public List<Arg> ls_arg;
                public string histoaccessor = "";
                public RelativeControlQR.Settings relativeSettings;
            }
            public RelativeControlQR.Settings relativeSettings;

            /// <summary>
            /// Type comes from the FullOutput prefix: "^=" gives eFql, "^%" gives eScreening,
            /// anything else eLocal, and any leading '^' drops two characters, so "^=ABC" becomes
            /// eFql with formula "ABC". label and originalLabel start equal, so IsCustomLabel is
            /// false until the label is edited. relativeTo_ must not be null; formulaMetaData may
            /// be, leaving format and histoaccessor null.
            /// </summary>
            static public Data.Formula NewFormula(BelreVo.TaskPane.Widgets.Output.Formula formula_, Identifier relativeTo_, Formula formulaMetaData, eStatsMethod statsmethod = eStatsMethod.eNone)
            {
                string label_ = BuildLabel(formula_, relativeTo_.description, formulaMetaData, statsmethod);

                return new Data.Formula
                {
                    type = formula_.FullOutput.StartsWith("^=") ? Data.Formula.eFormulatype.eFql : formula_.FullOutput.StartsWith("^%") ? Data.Formula.eFormulatype.eScreening : Data.Formula.eFormulatype.eLocal,
                    format = formulaMetaData == null ? null : formulaMetaData.format,
                    formula = formula_.FullOutput.StartsWith("^") ? formula_.FullOutput.Substring(2) : formula_.FullOutput, // Remove eventual ^ and ^%
                    label = label_,
                    originalLabel = label_,
                    relativeTo = relativeTo_.id,
                    histoaccessor = formulaMetaData == null ? null : formulaMetaData.histoaccessor,
                    statsmethod = statsmethod
                };
            }

            /// <summary>
            /// dialog selects a newline-and-dash prefix; otherwise the marker prefix used in
            /// labels. The enum's description text follows either way.
            /// </summary>
            static public string StatisticsLabel(Data.eStatsMethod statsmethod, bool dialog)
            {
                return (dialog ? "\n- " : "£cr£- Group Statistics: ") + EnumDescriptionConverter.Convert(statsmethod, typeof(Data.eStatsMethod))?.ToString();
            }

            /// <summary>
            /// Precedence: a custom description wins, then the first FQL code's description when
            /// there is no pattern, then the pattern with each Arg keyword substituted in list
            /// order, then the statistics suffix.
            /// </summary>
            static private string BuildLabel(BelreVo.TaskPane.Widgets.Output.Formula formula_, string relativeTo_, Formula formulaMetaData, eStatsMethod statsmethod)
            {
                // check if user has specified a custom label
                if (!string.IsNullOrEmpty(formula_.CustomFormulaDescription)) {
                    return formula_.CustomFormulaDescription;
                }

                if (formulaMetaData == null || formulaMetaData.labelPattern == null) {
                    return formula_.FqlCodes[0].Description;
                }

                // 260 is only the initial capacity; the builder grows as needed.
                StringBuilder label_ = new StringBuilder(formulaMetaData.labelPattern, 260);

                if (formulaMetaData.ls_arg == null) {
                    return label_.ToString();
                }
                foreach (Arg argMetaData in formulaMetaData.ls_arg) {
                    string value_ = "";

                    // An fqlIdx past the end, or an argIdx that fits none of the cases, leaves the
                    // value empty so the keyword is removed below.
                    if (argMetaData.fqlIdx < formula_.FqlCodes.Count) {
                        var fql_ = formula_.FqlCodes[argMetaData.fqlIdx];
                        if (argMetaData.argIdx < fql_.Arguments.Count && argMetaData.argIdx >= 0) {
                            var arg_ = fql_.Arguments[argMetaData.argIdx];

                            // && binds tighter than ||, so the argument is skipped if its value is
                            // excluded, or if an include list exists and lacks it.
                            if (argMetaData.ls_excludedKeyword != null && argMetaData.ls_excludedKeyword.FindIndex(s => s == arg_.OutputValue) >= 0 ||
                                argMetaData.ls_includedKeyword != null && argMetaData.ls_includedKeyword.FindIndex(s => s == arg_.OutputValue) == -1) {
                                // Don't include the argument in the label.
                            } else if (fql_.DisplayArguments == null || fql_.DisplayArguments.Count == 0 || argMetaData.argDisplayIdxMin < argMetaData.argIdx) {
                                value_ = arg_.OutputValue != argMetaData.defaultValue ? DisplayValue(arg_) : "";
                            } else if (arg_.OutputValue != argMetaData.defaultValue) {
                                for (int displayIdx = argMetaData.argDisplayIdxMin; displayIdx <= argMetaData.argDisplayIdxMax && displayIdx < fql_.DisplayArguments.Count; displayIdx++) {
                                    var arg2_ = fql_.DisplayArguments[displayIdx];
                                    if (!arg2_.IsDisabled)
                                        value_ += (value_.Length != 0 ? " " : "") + DisplayValue(arg2_);
                                }
                            }
                        } else if (argMetaData.argIdx == -1) { // Fql keyword (description)
                            value_ = fql_.Description; // Label with case information.
                        } else if (argMetaData.argIdx == -2) { // Is equal to targetted identifier.
                            value_ = relativeTo_;
                        }
                    }

                    // Example: pattern "Sales #P" with keyword "#P", prefix "for " and value "Q1"
                    // becomes "Sales for Q1"; with no value the space-before form is removed
                    // first, giving "Sales" with no stray space. Replace affects every occurrence.
                    if (value_ != null && value_.Length > 0)
                        label_.Replace(argMetaData.keyword, argMetaData.prefix + value_);
                    else { // If value is not set, remove the keyword from the label.
                        label_.Replace(" " + argMetaData.keyword, "");
                        label_.Replace(argMetaData.keyword + " ", "");
                        label_.Replace(argMetaData.keyword, "");
                    }
                }

                // Add statistics method.
                if (statsmethod != eStatsMethod.eNone)
                    label_.Append(StatisticsLabel(statsmethod, false));

                return label_.ToString();
            }

            /// <summary>
            /// Only arguments labeled "Date:" are reformatted, and only when their output value
            /// parses; others, and unparsable dates, use the argument's DisplayValue.
            /// </summary>
            static private string DisplayValue(Argument argument)
            {
                if (argument.Label == "Date:") // Convert dates with hidden times to be formatted the same way as except date was entered.
                {
                    string output = "";
                    if (TryParseDate(argument.OutputValue, ref output))
                    {
                        return output;
                    }
                }
                return argument.DisplayValue;
            }

            /// <summary>
            /// Parses with invariant culture, converting any offset to UTC, and writes a
            /// two-digit-year date: month first when the configured lang is "en-US" (also the
            /// default when unset), day first otherwise. Any exception is swallowed and reported as
            /// false.
            /// </summary>
            static private bool TryParseDate(string input, ref string output)
            {
                try
                {
                    var lang = QuickReportUI.Repository.Instance.GetConfig("lang", "en-US");
                    DateTime date;
                    if (DateTime.TryParse(input, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.NoCurrentDateDefault | DateTimeStyles.AdjustToUniversal, out date))
                    {
                        output = date.ToString(lang == "en-US" ? "MM/dd/yy" : "dd/MM/yy");
                        return true;
                    }
                }
                catch (Exception)
                {
                }
                return false;
            }
        }
        /// <summary>
        /// Pairs a formula with its comparison key and server metadata; equality and ordering
        /// depend only on the key, so formulas with the same FQL code names in any order are equal.
        /// </summary>
        public class FormulaState
        {
            private Key key;
            public Formula formula { get; set; }
            public Metadata.Formula formulaMetadata { get; set; }

            static internal Key GetKey(Formula formula)
            {
                return formula == null ? null : new Key(formula);
            }

            public FormulaState()
            {
            }
            public FormulaState(Formula formula)
            {
                Initialize(formula);
            }

            /// <summary>
            /// Reuses an existing key object by reinitializing it, otherwise creates one; a null
            /// formula yields a null key.
            /// </summary>
            public void Initialize(Formula formula_)
            {
                formula = formula_;
                if(key != null) {
                    key.Init(formula_);
                } else {
                    key = GetKey(formula_);
                }
            }

            /// <summary>
            /// Accepts a Key as well as a FormulaState, which lets GetFormulaMetadata match a state
            /// against a bare key. null ranks below a state that has a key, and any other type
            /// ranks below this one.
            /// </summary>
            public int CompareTo(Object o) {
                if (o == null) {
                    return (key != null ? 1 : 0);
                } else if(o is Key) {
                    return key.CompareTo(o);
                } else if(!(o is FormulaState)) {
                    return 1;
                }
                FormulaState other = o as FormulaState;
                if (other.key == key) {
                    return 0;
                }
                return key.CompareTo(other.key);
            }

            public override bool Equals(object o) {
                return CompareTo(o) == 0;
            }

            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            internal class Key
            {
                /// <summary>
                /// Names of the formula's FQL codes, sorted.
                /// </summary>
                internal List<string> ls_fqlcodes;

                internal Key(Formula formula_)
                {
                    ls_fqlcodes = GetLsFqlCodes(formula_);
                }

                internal void Init(Formula formula_)
                {
                    ls_fqlcodes.Clear();
                    ls_fqlcodes = GetLsFqlCodes(formula_);
                }

                /// <summary>
                /// Compares the sorted names element by element, then by length: ["A","B"] against
                /// ["A","B","C"] gives 2 - 3 = -1.
                /// </summary>
                internal int CompareTo(object o)
                {
                    if (o == null) {
                        return ls_fqlcodes != null ? 1 : 0;
                    } else if (!(o is Key)) {
                        return 1;
                    }
                    Key other = o as Key;
                    if (other.ls_fqlcodes == ls_fqlcodes) {
                        return 0;
                    }
                    for(int i = 0; i < Math.Min(ls_fqlcodes.Count, other.ls_fqlcodes.Count); i++)
                    {
                        int comparison = ls_fqlcodes[i].CompareTo(other.ls_fqlcodes[i]);
                        if (comparison != 0)
                        {
                            return comparison;
                        }
                    }
                    return ls_fqlcodes.Count - other.ls_fqlcodes.Count;
                }
                internal static List<string> GetLsFqlCodes(Formula formula)
                {
                    if (formula == null)
                    {
                        return null;
                    }
                    var ls_fqlcodes = formula.FqlCodes.Select(fqlcode => fqlcode.Name).ToList();
                    ls_fqlcodes.Sort();
                    return ls_fqlcodes;
                }
            }
        }
        public List<FormulaState> ls_formulaState { get; set; }
        /// <summary>
        /// The result is ordered by key, not by input order, and FetchMetadata relies on this
        /// order.
        /// </summary>
        private static List<FormulaState> GetLsFormulaState(List<Formula> ls_formula)
        {
            if (ls_formula == null)
            {
                return null;
            }
            var ls_formulaState = ls_formula.Select(formula => new FormulaState(formula)).ToList();
            ls_formulaState.Sort((p1, p2) => p1.CompareTo(p2));
            return ls_formulaState;
        }

        /// <summary>
        /// Clears the previous list in place, so any other holder of that list also sees it
        /// emptied, before replacing it.
        /// </summary>
        public void Initialize(List<Formula> ls_formula)
        {
            if (ls_formulaState != null)
            {
                ls_formulaState.Clear();
            }
            ls_formulaState = GetLsFormulaState(ls_formula);
        }

        /// <summary>
        /// A null argument matches only when this list is null too. Otherwise lists compare element
        /// by element through FormulaState.Equals, and since both are sorted by key, the same set
        /// of formulas matches regardless of input order.
        /// </summary>
        public bool IsEqual(FormulaSelectionState state)
        {
            if (state == null) {
                return ls_formulaState == null;
            } else if (state.ls_formulaState == ls_formulaState) {
                return true;
            }
            return ls_formulaState != null && state.ls_formulaState != null && ls_formulaState.SequenceEqual(state.ls_formulaState);
        }

        public Metadata metadata { get; set; }

        /// <summary>
        /// Each call replaces metadata with a fresh object. When the reply has no JSON, metadata
        /// stays empty and the states keep any earlier formulaMetadata.
        /// </summary>
        public void FetchMetadata(RemoteFctParams remotefctparams)
        {
            metadata = new Metadata();

            Query query = new Query();

            // Send formulalist to QR.
            query.Add(new Service.Action { action = "qr_query", parameters = new Parameters(this, "GETFORMULAMETADATA") });

            // Create command and execute on remotefct panel.
            IRemoteFctCommand.Result result = RemoteFctCommandFactory.RemoteFctService(remotefctparams.serviceType).Execute(query);

            // Process results
            if (result.parsedJson != null)
            {
                // Get "result[0].value.relativeSettings
                JToken jsonResult = ((JToken)result.parsedJson).SelectToken("result[0].value.relativeSettings", false);
                if (jsonResult != null)
                {
                    metadata.relativeSettings = JsonConvert.DeserializeObject<RelativeControlQR.Settings>(jsonResult.ToString());
                }
                // Get "result[0].value.ls_formulaMetadata
                jsonResult = ((JToken)result.parsedJson).SelectToken("result[0].value.ls_formulaMetadata", false);
                if(jsonResult != null)
                {
                    List<Metadata.Formula> ls_formulaMetadata = JsonConvert.DeserializeObject<List<Metadata.Formula>>(jsonResult.ToString());

                    // Metadata entries pair with states by position in the sorted list; surplus
                    // entries on either side are ignored.
                    for (int i = 0; i < Math.Min(ls_formulaMetadata.Count, ls_formulaState.Count); i++)
                    {
                        ls_formulaState[i].formulaMetadata = ls_formulaMetadata[i];
                    }
                }
            }
        }
        /// <summary>
        /// An exact FullOutput match is tried first, then a match on the sorted FQL code names;
        /// null when neither finds an entry.
        /// </summary>
        public Metadata.Formula GetFormulaMetadata(Formula formula) {
            foreach (FormulaState formulaState_ in ls_formulaState)
            {
                if (formulaState_.formula.FullOutput.Equals(formula.FullOutput))
                {
                    return formulaState_.formulaMetadata;
                }
            }
            FormulaState.Key key = FormulaState.GetKey(formula);
            foreach (FormulaState formulaState_ in ls_formulaState)
            {
                if (formulaState_.Equals(key))
                {
                    return formulaState_.formulaMetadata;
                }
            }
            return null;
        }
        }
}
