// Stands in for Office (Excel): the calculation of a formula made of numbers, text in quotes, TRUE and
// FALSE, references to one cell (of its sheet or, named, of another sheet of its workbook) and the
// operators + - * / ^ & with parentheses and signs, as Excel's automatic calculation keeps it: its value
// is calculated when the cell's value is read. A formula holding anything else (a function, a name,
// another workbook, a range of several cells), or one that refers back to itself, is not calculated:
// its value stays what was stored (a registered function's result, or none). A division by zero gives
// Excel's error value #DIV/0!, arithmetic on text #VALUE!. Application.Evaluate calculates its text the same way.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    internal sealed class Calculation
    {
        private static readonly Regex Token = new Regex(
            @"\G\s*(?:(?<number>(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?)|""(?<text>(?:[^""]|"""")*)""|(?<flag>TRUE|FALSE)(?![\w.(!])" +
            @"|(?<reference>(?:'(?:[^']|'')+'!|[A-Za-z_][\w.]*!)?\$?[A-Za-z]{1,3}\$?\d+)(?![\w.(!:])|(?<op>[-+*/^&()]))\s*",
            RegexOptions.IgnoreCase);

        /// <summary>Excel's error values (the Int32 codes a cell holds, as Excel hands them over COM): #DIV/0!, #VALUE!, #NAME?, #N/A.</summary>
        internal const int ErrorDivZero = -2146826281, ErrorValue = -2146826273, ErrorName = -2146826259, ErrorNA = -2146826246;

        /// <summary>How deep references to other formulas go before the formula counts as referring to itself.</summary>
        private const int MaxDepth = 100;

        private readonly WorksheetClass _sheet;
        private readonly List<Match> _tokens;
        private readonly int _depth;
        private int _next;

        private Calculation(WorksheetClass sheet, List<Match> tokens, int depth)
        {
            _sheet = sheet;
            _tokens = tokens;
            _depth = depth;
        }

        /// <summary>Calculates the formulas of the range's cells that the stand-in can calculate, keeping each one's value.</summary>
        public static void Calculate(RangeClass range)
        {
            if (range.AreaList.Count == 1 && range.Row1 == range.Row2 && range.Column1 == range.Column2)
                Calculate(range.Sheet, range.Row1, range.Column1, 0);
            else
                foreach (var (row, column) in range.Sheet.UsedCells().Where(cell => range.Holds(cell.Row, cell.Column)).ToList())
                    Calculate(range.Sheet, row, column, 0);
        }

        private static void Calculate(WorksheetClass sheet, int row, int column, int depth)
        {
            var cell = sheet.Peek(row, column);
            if (cell.Formula == null || depth > MaxDepth)
                return;
            if (TryCalculate(sheet, cell.Formula.Substring(1), depth, out object value))
                cell.Constant = value;
        }

        /// <summary>The value of a formula's text (without its "=") on the sheet; false when the stand-in does not calculate it.</summary>
        public static bool TryCalculate(WorksheetClass sheet, string text, int depth, out object value)
        {
            value = null;
            var tokens = new List<Match>();
            for (Match token = Token.Match(text); token.Success && token.Length > 0; token = token.NextMatch())
                tokens.Add(token);
            if (tokens.Sum(token => token.Length) != text.Length)
                return false;
            var calculation = new Calculation(sheet, tokens, depth);
            try
            {
                value = calculation.Concatenation();
                return calculation._next == tokens.Count;
            }
            catch (NotCalculated)
            {
                return false;
            }
            catch (Failed failed)
            {
                value = failed.Code;
                return true;
            }
        }

        private sealed class NotCalculated : Exception
        {
        }

        /// <summary>An error value that, as in Excel, becomes the whole formula's.</summary>
        private sealed class Failed : Exception
        {
            public readonly int Code;

            public Failed(int code)
            {
                Code = code;
            }
        }

        private string Op => _next < _tokens.Count && _tokens[_next].Groups["op"].Success ? _tokens[_next].Groups["op"].Value : null;

        private object Concatenation()
        {
            object value = Sum();
            while (Op == "&")
            {
                _next++;
                object right = Sum();
                value = Error(value) ?? Error(right) ?? (object)(Text(value) + Text(right));
            }
            return value;
        }

        private object Sum()
        {
            object value = Product();
            for (string op = Op; op == "+" || op == "-"; op = Op)
            {
                _next++;
                value = Arithmetic(value, Product(), (a, b) => op == "+" ? a + b : a - b);
            }
            return value;
        }

        private object Product()
        {
            object value = Power();
            for (string op = Op; op == "*" || op == "/"; op = Op)
            {
                _next++;
                value = Arithmetic(value, Power(), (a, b) => op == "*" ? a * b : b == 0 ? throw new Failed(ErrorDivZero) : a / b);
            }
            return value;
        }

        private object Power()
        {
            object value = Sign();
            while (Op == "^")
            {
                _next++;
                value = Arithmetic(value, Sign(), Math.Pow);
            }
            return value;
        }

        private object Sign()
        {
            string op = Op;
            if (op != "-" && op != "+")
                return Operand();
            _next++;
            return Arithmetic(0.0, Sign(), (a, b) => op == "-" ? -b : b);
        }

        private object Operand()
        {
            if (_next >= _tokens.Count)
                throw new NotCalculated();
            Match token = _tokens[_next++];
            if (token.Groups["number"].Success)
                return double.Parse(token.Groups["number"].Value, NumberStyles.Float, CultureInfo.InvariantCulture);
            if (token.Groups["text"].Success)
                return token.Groups["text"].Value.Replace("\"\"", "\"");
            if (token.Groups["flag"].Success)
                return string.Equals(token.Groups["flag"].Value, "TRUE", StringComparison.OrdinalIgnoreCase);
            if (token.Groups["reference"].Success)
            {
                RangeClass cell;
                try
                {
                    cell = (RangeClass)_sheet.Resolve(token.Groups["reference"].Value, null, null);
                }
                catch (COMException)
                {
                    throw new NotCalculated();
                }
                Calculate(cell.Sheet, cell.Row1, cell.Column1, _depth + 1);
                return cell.Sheet.Peek(cell.Row1, cell.Column1).Constant;
            }
            if (token.Groups["op"].Value != "(")
                throw new NotCalculated();
            object value = Concatenation();
            if (Op != ")")
                throw new NotCalculated();
            _next++;
            return value;
        }

        /// <summary>An error value (the Int32 code a cell holds) goes on as the result.</summary>
        private static object Error(object value) => value is int ? value : null;

        private static object Arithmetic(object left, object right, Func<double, double, double> operation) =>
            Error(left) ?? Error(right) ?? operation(Number(left), Number(right));

        private static double Number(object value)
        {
            switch (value)
            {
                case null: return 0;
                case bool flag: return flag ? 1 : 0;
                case double number: return number;
                case string text when double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double number): return number;
                case string _: throw new Failed(ErrorValue);
                default: throw new NotCalculated();
            }
        }

        private static string Text(object value)
        {
            switch (value)
            {
                case null: return "";
                case bool flag: return flag ? "TRUE" : "FALSE";
                case double number: return number.ToString(CultureInfo.InvariantCulture);
                default: return value.ToString();
            }
        }
    }
}
