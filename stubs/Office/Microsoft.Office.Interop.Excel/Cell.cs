// Stands in for Office (Excel): what one cell of a worksheet holds.
using System;
using System.Globalization;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// A cell's value (a double, string or bool; dates as serial numbers), its formula and number format.
    /// A formula is stored, not calculated: its value is the constant it is, else empty.
    /// </summary>
    internal sealed class Cell
    {
        public const string General = "General";

        public static readonly Cell Empty = new Cell();

        public object Constant;

        /// <summary>The cell's formats (font, fill, borders, alignment, ...) by name; null until one is set.</summary>
        public System.Collections.Generic.Dictionary<string, object> Formats;
        public string Formula;
        public string NumberFormat = General;

        /// <summary>A cell holding the same value, formula and formats.</summary>
        public Cell Copy()
        {
            return new Cell { Constant = Constant, Formula = Formula, NumberFormat = NumberFormat,
                              Formats = Formats == null ? null : new System.Collections.Generic.Dictionary<string, object>(Formats) };
        }

        public object GetValue(bool dates)
        {
            return dates && Constant is double serial && IsDateFormat(NumberFormat) ? DateTime.FromOADate(serial) : Constant;
        }

        /// <summary>The formula, or the constant as it would be typed.</summary>
        public string FormulaText
        {
            get
            {
                if (Formula != null)
                    return Formula;
                switch (Constant)
                {
                    case null: return "";
                    case bool flag: return flag ? "TRUE" : "FALSE";
                    case double number: return number.ToString(CultureInfo.InvariantCulture);
                    default: return Constant.ToString();
                }
            }
        }

        /// <summary>Takes a value as Excel takes typed input: "=..." is a formula, "12" a number, "TRUE" a flag.</summary>
        public void Enter(object value)
        {
            Formula = null;
            value = A1.Given(value);
            if (value is string text && text.Length > 1 && text[0] == '=')
            {
                Formula = text;
                Constant = Parse(text.Substring(1), true);
            }
            else if (value is string typed)
                Constant = Parse(typed, false);
            else if (value is DateTime date)
            {
                Constant = date.ToOADate();
                if (NumberFormat == General)
                    NumberFormat = "m/d/yyyy";
            }
            else if (value == null || value is bool)
                Constant = value;
            else if (value is IConvertible number && number.GetTypeCode() >= TypeCode.SByte && number.GetTypeCode() <= TypeCode.Decimal)
                Constant = number.ToDouble(CultureInfo.InvariantCulture);
            else
                Constant = Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        /// <summary>A number, TRUE or FALSE, or text; in a formula only a constant, text in quotes, has a value.</summary>
        private static object Parse(string text, bool inFormula)
        {
            if (text.Length == 0)
                return null;
            if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double number))
                return number;
            if (string.Equals(text, "TRUE", StringComparison.OrdinalIgnoreCase))
                return true;
            if (string.Equals(text, "FALSE", StringComparison.OrdinalIgnoreCase))
                return false;
            if (!inFormula)
                return text;
            if (text.Length > 1 && text[0] == '"' && text[text.Length - 1] == '"' && !text.Substring(1, text.Length - 2).Replace("\"\"", "").Contains("\""))
                return text.Substring(1, text.Length - 2).Replace("\"\"", "\"");
            return null;
        }

        private static bool IsDateFormat(string format)
        {
            return format != General && format.IndexOf('"') < 0 && format.IndexOfAny(new[] { 'd', 'D', 'y', 'Y' }) >= 0;
        }
    }
}
