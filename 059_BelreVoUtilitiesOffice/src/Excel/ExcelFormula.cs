/*
 * Splits Excel formula text into a flat list of tokens, each with a type, a subtype and a nesting
 * level, and can write formula text back from a run of tokens. Parse walks the text once,
 * character by character, gathering operand characters in a buffer. The buffer becomes an Operand
 * token whenever a quote, bracket, separator, operator or whitespace is met. A stack of open
 * Function and Subexpression Start tokens gives each token its level and pairs each closing
 * bracket with its opener. After the walk, whitespace that lies between two operands is retyped as
 * the intersection operator.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// One piece of an Excel formula: an operand, a function or subexpression boundary, an argument
    /// separator, an operator or whitespace.
    /// </summary>
    public class ExcelFormulaToken
    {
        /// <summary>
        /// The subtype defaults to Nothing, and Level starts at 0 until the parser sets it.
        /// </summary>
        public ExcelFormulaToken(string value, ExcelFormulaTokenType type, ExcelFormulaTokenSubtype subtype = ExcelFormulaTokenSubtype.Nothing)
        {
            Value = value;
            Type = type;
            Subtype = subtype;
        }

        public string Value { get; set; }

        public ExcelFormulaTokenType Type { get; set; }

        public ExcelFormulaTokenSubtype Subtype { get; set; }

        /// <summary>
        /// How deep the token sits in functions and subexpressions: 0 at the top of the formula. A
        /// Start or Stop token has the level of the expression around it.
        /// </summary>
        public int Level { get; set; }

        /// <summary>
        /// Free for the caller, for example the evaluated value of the token.
        /// </summary>
        public string Tag { get; set; }

        public override string ToString()
        {
            return Value;
        }
    }

    /// <summary>
    /// An Excel formula split into its tokens. A text that does not start with "=" is one text
    /// operand.
    /// </summary>
    public class ExcelFormula : IList<ExcelFormulaToken>
    {
        /// <summary>
        /// At a '#' that starts an operand, the first entry the text begins with, in any case,
        /// becomes one Error operand.
        /// </summary>
        private static readonly string[] Errors = { "#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A", "#GETTING_DATA", "#SPILL!", "#CALC!", "#FIELD!", "#BLOCKED!", "#CONNECT!", "#BUSY!", "#UNKNOWN!" };
        /// <summary>
        /// These are tried before the one-character operators, so that "&gt;=" is not split into
        /// "&gt;" and "=".
        /// </summary>
        private static readonly string[] ComparisonOperators = { ">=", "<=", "<>" };

        private readonly List<ExcelFormulaToken> _tokens = new List<ExcelFormulaToken>();

        public ExcelFormula(string formula)
        {
            // A null formula becomes empty, and Parse leaves an empty formula with no tokens.
            Formula = formula ?? string.Empty;
            Parse();
        }

        private ExcelFormula(IEnumerable<ExcelFormulaToken> tokens)
        {
            // The token objects themselves are shared with the caller, not copied.
            _tokens.AddRange(tokens);
            var text = new StringBuilder();
            foreach (var token in _tokens)
            {
                if (token.Type == ExcelFormulaTokenType.Operand && token.Subtype == ExcelFormulaTokenSubtype.Text)
                {
                    // Text operands are quoted again, with inner quotes doubled. A Function Start
                    // writes its name and "(", and a Subexpression Start writes only "(". Every
                    // Stop writes ")", and every Argument writes ",". For example, the tokens SUM
                    // Start, A1, Argument, 2, Stop give "SUM(A1,2)". No leading "=" is written,
                    // and an array constant comes back as "ARRAY(...)".
                    text.Append('"').Append(token.Value.Replace("\"", "\"\"")).Append('"');
                }
                else if (token.Subtype == ExcelFormulaTokenSubtype.Start)
                {
                    text.Append(token.Type == ExcelFormulaTokenType.Function ? token.Value + "(" : "(");
                }
                else if (token.Subtype == ExcelFormulaTokenSubtype.Stop)
                {
                    text.Append(')');
                }
                else
                {
                    text.Append(token.Type == ExcelFormulaTokenType.Argument ? "," : token.Value);
                }
            }
            Formula = text.ToString();
        }

        /// <summary>
        /// The count tokens from start on, as a formula of their own (an argument of a function,
        /// say), whose text is written again from them.
        /// </summary>
        public ExcelFormula SubFormula(int start, int count)
        {
            // List.GetRange throws when the range falls outside the list. Its copy is shallow, so
            // the token objects are shared: changing a token's Value through the subformula also
            // changes this one.
            return new ExcelFormula(_tokens.GetRange(start, count));
        }

        /// <summary>
        /// Formula is the text as given or as rebuilt; editing tokens through the IList members
        /// does not update it.
        /// </summary>
        public string Formula { get; }

        #region IList

        public ExcelFormulaToken this[int index]
        {
            get { return _tokens[index]; }
            set { _tokens[index] = value; }
        }

        public int Count => _tokens.Count;

        public bool IsReadOnly => false;

        public void Add(ExcelFormulaToken item) => _tokens.Add(item);

        public void Clear() => _tokens.Clear();

        public bool Contains(ExcelFormulaToken item) => _tokens.Contains(item);

        public void CopyTo(ExcelFormulaToken[] array, int arrayIndex) => _tokens.CopyTo(array, arrayIndex);

        public IEnumerator<ExcelFormulaToken> GetEnumerator() => _tokens.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => _tokens.GetEnumerator();

        public int IndexOf(ExcelFormulaToken item) => _tokens.IndexOf(item);

        public void Insert(int index, ExcelFormulaToken item) => _tokens.Insert(index, item);

        public bool Remove(ExcelFormulaToken item) => _tokens.Remove(item);

        public void RemoveAt(int index) => _tokens.RemoveAt(index);

        #endregion

        private void Parse()
        {
            var text = Formula;
            if (text.Length == 0)
            {
                return;
            }

            // Text that does not start with "=", or that is "=" alone, becomes one Text operand
            // that holds the whole text.
            if (text[0] != '=' || text.Length == 1)
            {
                _tokens.Add(new ExcelFormulaToken(text, ExcelFormulaTokenType.Operand, ExcelFormulaTokenSubtype.Text));
                return;
            }

            // Each open function or subexpression, innermost last.
            var open = new Stack<ExcelFormulaToken>();
            var operand = new StringBuilder();
            // Starts at 1 to skip the leading "=".
            var i = 1;

            while (i < text.Length)
            {
                var c = text[i];

                if (c == '"')
                {
                    // Any pending operand is flushed first. The text between the quotes becomes
                    // the value, with each doubled quote turned into one, so ="a""b" gives the
                    // operand a"b.
                    FlushOperand(operand, open.Count);
                    var end = ReadQuoted(text, i, '"');
                    var value = text.Substring(i + 1, end - i - 1).Replace("\"\"", "\"");
                    AddToken(value, ExcelFormulaTokenType.Operand, ExcelFormulaTokenSubtype.Text, open.Count);
                    i = end + 1;
                    continue;
                }

                if (c == '\'')
                {
                    // A quoted sheet name belongs to the reference that follows it.
                    var end = ReadQuoted(text, i, '\'');
                    // Kept with its quotes inside the operand buffer, with no flush, so 'My
                    // Sheet'!A1 stays one Range operand.
                    operand.Append(text, i, end - i + 1);
                    i = end + 1;
                    continue;
                }

                if (c == '[')
                {
                    // Nested brackets are counted, so a structured reference such as
                    // Table1[[#Headers],[Col]] stays one operand and its '#' and ',' split
                    // nothing.
                    var end = ReadBracket(text, i);
                    operand.Append(text, i, end - i + 1);
                    i = end + 1;
                    continue;
                }

                // Only a '#' that starts an operand is tried against Errors. In A1# the buffer
                // already holds A1, so the '#' is appended. A '#' that matches no entry also falls
                // through and is appended.
                if (c == '#' && operand.Length == 0)
                {
                    var error = Array.Find(Errors, e => string.Compare(text, i, e, 0, e.Length, StringComparison.OrdinalIgnoreCase) == 0);
                    if (error != null)
                    {
                        AddToken(text.Substring(i, error.Length), ExcelFormulaTokenType.Operand, ExcelFormulaTokenSubtype.Error, open.Count);
                        i += error.Length;
                        continue;
                    }
                }

                // The sign of a number's exponent, as in 1.5E+3, is part of the number.
                if ((c == '+' || c == '-') && operand.Length > 1 && IsScientificMantissa(operand.ToString()))
                {
                    operand.Append(c);
                    i++;
                    continue;
                }

                // A run of spaces, tabs and line breaks becomes one Whitespace token, which
                // MarkIntersections may retype later.
                if (c == ' ' || c == '\n' || c == '\r' || c == '\t')
                {
                    FlushOperand(operand, open.Count);
                    var start = i;
                    while (i < text.Length && (text[i] == ' ' || text[i] == '\n' || text[i] == '\r' || text[i] == '\t'))
                    {
                        i++;
                    }

                    AddToken(text.Substring(start, i - start), ExcelFormulaTokenType.Whitespace, ExcelFormulaTokenSubtype.Nothing, open.Count);
                    continue;
                }

                // The buffer is not flushed here: a non-empty buffer is taken as the function's
                // name. Without one, the bracket opens a Subexpression. The Start token gets the
                // outer level, and the tokens inside get that level plus 1.
                if (c == '(')
                {
                    if (operand.Length > 0)
                    {
                        var function = new ExcelFormulaToken(operand.ToString(), ExcelFormulaTokenType.Function, ExcelFormulaTokenSubtype.Start) { Level = open.Count };
                        operand.Clear();
                        _tokens.Add(function);
                        open.Push(function);
                    }
                    else
                    {
                        var subexpression = new ExcelFormulaToken(string.Empty, ExcelFormulaTokenType.Subexpression, ExcelFormulaTokenSubtype.Start) { Level = open.Count };
                        _tokens.Add(subexpression);
                        open.Push(subexpression);
                    }

                    i++;
                    continue;
                }

                // An array constant opens a Function Start named ARRAY, so its separators become
                // Argument tokens.
                if (c == '{')
                {
                    FlushOperand(operand, open.Count);
                    var array = new ExcelFormulaToken("ARRAY", ExcelFormulaTokenType.Function, ExcelFormulaTokenSubtype.Start) { Level = open.Count };
                    _tokens.Add(array);
                    open.Push(array);
                    i++;
                    continue;
                }

                // Either closing bracket pops the innermost opener, whatever its kind. The Stop
                // token takes the opener's type and the level after the pop, which matches its
                // Start. A closer with nothing open becomes an Unknown token at level 0.
                if (c == ')' || c == '}')
                {
                    FlushOperand(operand, open.Count);
                    if (open.Count > 0)
                    {
                        var start = open.Pop();
                        AddToken(string.Empty, start.Type, ExcelFormulaTokenSubtype.Stop, open.Count);
                    }
                    else
                    {
                        AddToken(c.ToString(), ExcelFormulaTokenType.Unknown, ExcelFormulaTokenSubtype.Nothing, 0);
                    }

                    i++;
                    continue;
                }

                // ',' always separates, but ';' separates only when directly inside an array
                // constant. Inside a function, the separator is an Argument; at the top level or
                // in a subexpression, it is the union operator, as in =(A1,B1).
                if (c == ',' || (c == ';' && open.Count > 0 && open.Peek().Value == "ARRAY"))
                {
                    FlushOperand(operand, open.Count);
                    if (open.Count > 0 && open.Peek().Type == ExcelFormulaTokenType.Function)
                    {
                        AddToken(c.ToString(), ExcelFormulaTokenType.Argument, ExcelFormulaTokenSubtype.Nothing, open.Count);
                    }
                    else
                    {
                        AddToken(c.ToString(), ExcelFormulaTokenType.OperatorInfix, ExcelFormulaTokenSubtype.Union, open.Count);
                    }

                    i++;
                    continue;
                }

                // The bound check keeps Substring inside the text at the last character.
                if (i + 1 < text.Length && Array.IndexOf(ComparisonOperators, text.Substring(i, 2)) >= 0)
                {
                    FlushOperand(operand, open.Count);
                    AddToken(text.Substring(i, 2), ExcelFormulaTokenType.OperatorInfix, ExcelFormulaTokenSubtype.Logical, open.Count);
                    i += 2;
                    continue;
                }

                if ("+-*/^&=<>".IndexOf(c) >= 0)
                {
                    FlushOperand(operand, open.Count);
                    // "=-A1" gives a prefix minus, because nothing precedes it. "=A1-B1" gives an
                    // infix minus, because an operand precedes it.
                    if ((c == '+' || c == '-') && IsPrefixPosition())
                    {
                        AddToken(c.ToString(), ExcelFormulaTokenType.OperatorPrefix, ExcelFormulaTokenSubtype.Math, open.Count);
                    }
                    else
                    {
                        // '&' is Concatenation, '=', '<' and '>' are Logical, and '+', '-', '*',
                        // '/' and '^' are Math.
                        var subtype = c == '&' ? ExcelFormulaTokenSubtype.Concatenation
                            : "=<>".IndexOf(c) >= 0 ? ExcelFormulaTokenSubtype.Logical
                            : ExcelFormulaTokenSubtype.Math;
                        AddToken(c.ToString(), ExcelFormulaTokenType.OperatorInfix, subtype, open.Count);
                    }

                    i++;
                    continue;
                }

                if (c == '%')
                {
                    FlushOperand(operand, open.Count);
                    AddToken("%", ExcelFormulaTokenType.OperatorPostfix, ExcelFormulaTokenSubtype.Math, open.Count);
                    i++;
                    continue;
                }

                // Letters, digits, '.', '!', ':', '$' and any other character not handled above
                // join the operand buffer.
                operand.Append(c);
                i++;
            }

            // The last operand is flushed here. Openers that were never closed are left without
            // Stop tokens.
            FlushOperand(operand, open.Count);
            MarkIntersections();
        }

        /// <summary>
        /// Whitespace between two operands is Excel's intersection operator.
        /// </summary>
        private void MarkIntersections()
        {
            // The first and last tokens are skipped, since each needs a neighbour on both sides.
            for (var k = 1; k < _tokens.Count - 1; k++)
            {
                var token = _tokens[k];
                if (token.Type != ExcelFormulaTokenType.Whitespace)
                {
                    continue;
                }

                var before = _tokens[k - 1];
                var after = _tokens[k + 1];
                // In "=A1:B5 B2:C3" the space sits between two Range operands and becomes
                // Intersection. A space after ")" or "%" and before an operand or "(" also counts.
                var endsOperand = before.Type == ExcelFormulaTokenType.Operand || before.Subtype == ExcelFormulaTokenSubtype.Stop || before.Type == ExcelFormulaTokenType.OperatorPostfix;
                var startsOperand = after.Type == ExcelFormulaTokenType.Operand || after.Subtype == ExcelFormulaTokenSubtype.Start;
                if (endsOperand && startsOperand)
                {
                    token.Type = ExcelFormulaTokenType.OperatorInfix;
                    token.Subtype = ExcelFormulaTokenSubtype.Intersection;
                }
            }
        }

        private bool IsPrefixPosition()
        {
            // The scan runs backwards over earlier tokens and skips whitespace; with nothing
            // before, the sign is a prefix.
            for (var k = _tokens.Count - 1; k >= 0; k--)
            {
                var previous = _tokens[k];
                if (previous.Type == ExcelFormulaTokenType.Whitespace)
                {
                    continue;
                }

                // After an operator, an argument separator or an opening bracket, the sign is a
                // prefix. After an operand, a Stop or a '%', it is infix.
                return previous.Type == ExcelFormulaTokenType.OperatorInfix
                       || previous.Type == ExcelFormulaTokenType.OperatorPrefix
                       || previous.Type == ExcelFormulaTokenType.Argument
                       || previous.Subtype == ExcelFormulaTokenSubtype.Start;
            }

            return true;
        }

        private void FlushOperand(StringBuilder operand, int level)
        {
            if (operand.Length == 0)
            {
                return;
            }

            var value = operand.ToString();
            operand.Clear();
            AddToken(value, ExcelFormulaTokenType.Operand, OperandSubtype(value), level);
        }

        private void AddToken(string value, ExcelFormulaTokenType type, ExcelFormulaTokenSubtype subtype, int level)
        {
            _tokens.Add(new ExcelFormulaToken(value, type, subtype) { Level = level });
        }

        private static ExcelFormulaTokenSubtype OperandSubtype(string value)
        {
            // TRUE and FALSE in any case are Logical. Text that parses as an invariant-culture
            // float, such as "1.5E+3", is a Number. Anything else, such as "A1" or a defined name,
            // is a Range.
            if (string.Equals(value, "TRUE", StringComparison.OrdinalIgnoreCase) || string.Equals(value, "FALSE", StringComparison.OrdinalIgnoreCase))
            {
                return ExcelFormulaTokenSubtype.Logical;
            }

            return double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out _)
                ? ExcelFormulaTokenSubtype.Number
                : ExcelFormulaTokenSubtype.Range;
        }

        private static bool IsScientificMantissa(string operand)
        {
            var last = operand[operand.Length - 1];
            if (last != 'E' && last != 'e')
            {
                return false;
            }

            // Only a decimal point is allowed, so "1.5" passes while "A1" and "-1" do not.
            return double.TryParse(operand.Substring(0, operand.Length - 1), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out _);
        }

        /// <summary>
        /// Index of the quote that closes the quoted text starting at start; a doubled quote stays
        /// inside.
        /// </summary>
        private static int ReadQuoted(string text, int start, char quote)
        {
            var i = start + 1;
            while (i < text.Length)
            {
                if (text[i] == quote)
                {
                    // A doubled quote is part of the text and is skipped whole.
                    if (i + 1 < text.Length && text[i + 1] == quote)
                    {
                        i += 2;
                        continue;
                    }

                    return i;
                }

                i++;
            }

            // With no closing quote, the last index is returned, so the quoted part runs to the
            // end of the text.
            return text.Length - 1;
        }

        private static int ReadBracket(string text, int start)
        {
            // Starts at the opening '[' itself, so depth is 1 after it and returns to 0 only at
            // its matching ']'. Without a match, the last index is returned and the rest of the
            // text joins the operand.
            var depth = 0;
            for (var i = start; i < text.Length; i++)
            {
                if (text[i] == '[')
                {
                    depth++;
                }
                else if (text[i] == ']' && --depth == 0)
                {
                    return i;
                }
            }

            return text.Length - 1;
        }
    }
}
