/*
 * Lets a user edit an annotation's filter expression as text written over short names instead of
 * full filter strings. The constructor names each filter E0, E1 and so on, puts each name in place
 * of that filter's text in the stored expression, and writes | and & as OR and AND. Validate
 * checks parenthesis balance, allowed tokens and operator placement, and checks that no single
 * parenthesis level mixes AND with OR, and it reports the outcome through ValidationResult.
 * OkButton_Click turns the names back into filter text and produces a symbol form in
 * FetchStringEsc and a word form in the ResultString field.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// Logic Expression Dialog
    /// </summary>
    public partial class LogicExpression : INotifyPropertyChanged
    {
        /// <summary>
        /// Filters keyed by the names used in the expression
        /// </summary>
        public ObservableCollection<KeyValuePair<string, Filter>> FilterProps => _filters;

        /// <summary>
        /// Next number for a filter name; the constructor post-increments it, so names follow the
        /// order of sa.Filters.
        /// </summary>
        private int _num;

        private string _resultString = "";

        /// <summary>
        /// Presentation expression
        /// </summary>
        public string ResultString
        {
            get => _resultString;
            set
            {
                // Null is ignored, so the property never holds null and no change notification is
                // raised for it.
                if (value != null)
                {
                    _resultString = value;
                    NotifyPropertyChanged(nameof(ResultString));
                }
            }
        }

        /// <summary>
        /// Stays empty until OkButton_Click fills it with the symbol form of the expression.
        /// </summary>
        private string _resultStringEsc = "";

        /// <summary>
        /// Data expression
        /// </summary>
        public string FetchStringEsc => _resultStringEsc;

        private string _validationResult = "";

        /// <summary>
        /// Show the validation result
        /// </summary>
        public string ValidationResult
        {
            get => _validationResult;
            set
            {
                if (value != null)
                {
                    _validationResult = value;
                    NotifyPropertyChanged(nameof(ValidationResult));
                }
            }
        }
        /// <summary>
        /// OR
        /// </summary>
        public string OrString => _filters.Count > 0 ? BitArrayToString("OR") : "";
        /// <summary>
        /// AND
        /// </summary>
        public string AndString => _filters.Count > 0 ? BitArrayToString("AND") : "";

        /// <summary>
        /// PropertyChanged EventHandler
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        private void NotifyPropertyChanged(string propertyName){
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Takes in a selected annotation and displays the logic expression in the ui
        /// </summary>
        /// <param name="sa">SelectedAnnotation</param>
        public LogicExpression(AnnotationManager.SelectedAnnotationViewModel sa)
        {
            InitializeComponent();
            var temp = sa.Filter;
            // Names follow collection order: three filters become E0, E1 and E2.
            sa.Filters.ToList().ForEach(a => _filters.Add(new KeyValuePair<string, Filter>("E" + _num++, a)));
            _filters.ToList().ForEach(a => temp = temp.Replace(a.Value.ToFilter(), a.Key));
            // Operators are rewritten only after each filter's text has been replaced by its name,
            // so a | or & inside filter text is no longer there to be changed.
            temp = temp.Replace("|", "OR");
            temp = temp.Replace("&", "AND");
            // With one filter both strings are just "E0", and with none both are empty, so
            // Distinct leaves a single item.
            LogicComboBox.ItemsSource = new List<string> { OrString, AndString }.Distinct();
            ResultString = temp;
            // An empty expression short-circuits past Validate, so the final call makes sure
            // ValidationResult is set on every path.
            if (temp is "" || !Validate())
                LogicComboBox.SelectedIndex = 0;
            Validate();
        }

        /// <summary>
        /// Ordered name-to-filter pairs; the order fixes the numbering and the reverse-order
        /// expansion.
        /// </summary>
        private readonly ObservableCollection<KeyValuePair<string, Filter>> _filters = new ObservableCollection<KeyValuePair<string, Filter>>();

        /// <summary>
        /// Takes the expression in the input box and converts the E numbers to filter strings
        /// </summary>
        internal void OkButton_Click()
        {
            // AND and OR become symbols before any name is expanded, so those words inside a
            // filter's text are not rewritten.
            var temp = _resultString.ToUpper(CultureInfo.InvariantCulture);
            temp = temp.Replace("AND", "&").Replace("OR", "|");
            // Names are expanded in reverse order so that a longer name such as E10 is replaced
            // before E1 can consume its prefix.
            _filters.Reverse().ToList().ForEach(a => temp = temp.Replace(a.Key, a.Value.ToFilter()));
            _resultStringEsc = temp;

            // This pass keeps the words AND and OR and writes the field directly, so no
            // PropertyChanged is raised for ResultString.
            temp = _resultString.ToUpper(CultureInfo.InvariantCulture);
            _filters.Reverse().ToList().ForEach(a => temp = temp.Replace(a.Key, a.Value.ToFilter()));
            _resultString = temp;
        }

        /// <summary>
        /// Joins every filter name with the junction: two filters with OR give "(E0 OR E1)" and one
        /// filter gives "E0". Callers use it only when at least one filter exists, because the
        /// final removal needs a separator to be present.
        /// </summary>
        private string BitArrayToString(string junction)
        {
            var str = new StringBuilder();
            if (_filters.Count > 1) str.Append("(");
            _filters.ToList().ForEach(a => str.Append(a.Key).Append(" ").Append(junction).Append(" "));
            // Drops the trailing " OR " (4 characters) or " AND " (5 characters): "(E0 OR E1 OR "
            // has length 13, so characters 9 to 12 are removed.
            str.Remove(str.Length - 4 - (junction is "AND" ? 1 : 0), 4 + (junction is "AND" ? 1 : 0));
            if (_filters.Count > 1) str.Append(")");
            return str.ToString();
        }

        private void ValidateButton_Click(object sender, RoutedEventArgs e)
        { Validate(); }

        /// <summary>
        /// Runs the checks in order and stops at the first failure, leaving its message in
        /// ValidationResult; returns true only when every check passes.
        /// </summary>
        private bool Validate()
        {
            var left = 0;
            var right = 0;

            // A closing parenthesis that comes before its opening one fails at once, even if the
            // totals would balance later.
            for (var c = 0; c < _resultString.Length; c++)
            {
                if (_resultString[c] is '(')
                    left++;
                else if (_resultString[c] is ')')
                    right++;
                if (right > left)
                {
                    ValidationResult = @"Parentheses mismatch.";
                    return false;
                }
            }
            if (left != right)
            {
                ValidationResult = @"Parentheses mismatch.";
                return false;
            }

            // After names, parentheses, spaces and operators are removed, nothing may remain: "E0
            // XOR E1" leaves "X" and is rejected.
            var temp = _resultString.ToUpper(CultureInfo.InvariantCulture);
            _filters.Reverse().ToList().ForEach(a => temp = temp.Replace(a.Key, ""));
            temp = temp.Replace("(", "");
            temp = temp.Replace(")", "");
            temp = temp.Replace(" ", "");
            temp = temp.Replace("&", "");
            temp = temp.Replace("|", "");
            temp = temp.Replace("AND", "");
            temp = temp.Replace("OR", "");
            if (temp.Length != 0)
            {
                ValidationResult = @"String contain an invalid character(s).";
                return false;
            }

            // From here operators are single characters and spaces are gone, so neighbour patterns
            // such as ")(" or "|)" can be matched directly.
            temp = _resultString.ToUpper(CultureInfo.InvariantCulture);
            temp = temp.Replace(" ", "");
            temp = temp.Replace("AND", "&");
            temp = temp.Replace("OR", "|");
            if (temp.Contains(")("))
            {
                ValidationResult = @"Missing operator between parenthesis.";
                return false;
            }
            if (temp.Contains("()"))
            {
                ValidationResult = @"Empty parenthesis are not allowed.";
                return false;
            }
            if (temp.Contains("|)") || temp.Contains("&)"))
            {
                ValidationResult = @"Missing operand after operator.";
                return false;
            }
            if (temp.Contains("(&") || temp.Contains("(|"))
            {
                ValidationResult = @"Missing operand before operator.";
                return false;
            }
            if (temp.EndsWith("|") || temp.EndsWith("&"))
            {
                ValidationResult = @"Cannot end with operator.";
                return false;
            }
            if (temp.StartsWith("|") || temp.StartsWith("&"))
            {
                ValidationResult = @"Cannot start with operator.";
                return false;
            }
            // With parentheses removed, operands split only by parentheses count as adjacent:
            // "E0(E1)" becomes "E0E1".
            temp = temp.Replace(")", ""); 
            temp = temp.Replace("(", ""); 
            if (temp.Contains("&&") || temp.Contains("||") || temp.Contains("&|") || temp.Contains("|&"))
            {
                ValidationResult = @"Consecutive operators are not allowed.";
                return false;
            }
            // Every ordered pair of names, including a name paired with itself, is tested as a
            // concatenation such as "E0E1".
            if (_filters.ToList().Any(b => _filters.ToList().Any(a => temp.Contains(a.Key + b.Key))))
            {
                ValidationResult = @"Consecutive operands are not allowed.";
                return false;
            }

            temp = _resultString.ToUpper(CultureInfo.InvariantCulture);
            temp = temp.Replace("AND", "&");
            temp = temp.Replace("OR", "|");
            // Wrapping the whole expression in parentheses turns the top level into a group the
            // regex can find.
            temp = "(" + temp.Replace(" ", "") + ")";
            // .NET balancing groups push DEPTH at each opening parenthesis and pop it at each
            // closing one, and the conditional fails if any DEPTH is left, so each match is one
            // balanced parenthesized group.
            const string reg = @"\((?>[^()]+|\((?<DEPTH>)|\)(?<-DEPTH>))*(?(DEPTH)(?!))\)";
            var results = new List<string>() { temp };
            var found = new List<string>();
            // The results list grows while it is scanned: each match's inner text is queued, so
            // nested groups at any depth are collected in found.
            for (var i = 0; i < results.Count; i++)
            {
                foreach (Match m in Regex.Matches(results[i], reg, RegexOptions.IgnorePatternWhitespace))
                {
                    if (m.ToString().Contains("(") || m.ToString().Contains(")"))
                        results.Add(m.ToString().Substring(1, m.Length - 2));
                    found.Add(m.ToString());
                }
            }
            foreach (var m in found)
            {
                // Deletes the groups nested inside this group and leaves only its own level:
                // "((E0&E1)|E2)" reduces to "(|E2)", which has only |, while "(E0&E1|E2)" keeps
                // both operators and fails.
                var s = Regex.Matches(m.Substring(1, m.Length - 2), reg, RegexOptions.IgnorePatternWhitespace).Cast<Match>()
                    .Aggregate(m, (current, m2) => current.Replace(m2.ToString(), ""));
                if (s.Contains('&') && s.Contains('|'))
                {
                    ValidationResult = @"Please explicitly parenthesize ANDs and ORs.";
                    return false;
                }
            }

            ValidationResult = @"Valid.";
            return true;
        }

        /// <summary>
        /// Any key press clears the earlier message, since the edited text may no longer be what
        /// was validated.
        /// </summary>
        private void LogicComboBox_KeyDown(object sender, KeyEventArgs e)
        { ValidationResult = ""; }
    }
}
