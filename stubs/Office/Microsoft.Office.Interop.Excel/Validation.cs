// Stands in for Office (Excel): the data validation rule of a range's cells, kept on each cell, and the
// class behind it. A range without a rule fails on reading its Type, as in Excel, and reads its texts as null.
using System;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("C3717578-6BA5-4312-8017-870CCD8E5E2D")]
    public interface Validation
    {
        int Type { get; }
        int AlertStyle { get; }
        int Operator { get; }
        string Formula1 { get; }
        string Formula2 { get; }
        string ErrorMessage { get; set; }
        string ErrorTitle { get; set; }
        string InputMessage { get; set; }
        string InputTitle { get; set; }
        bool IgnoreBlank { get; set; }
        bool InCellDropdown { get; set; }
        bool ShowError { get; set; }
        bool ShowInput { get; set; }

        /// <summary>True when the top-left cell's value meets the rule.</summary>
        bool Value { get; }

        /// <summary>Gives the cells a rule; Excel refuses a second one until Delete.</summary>
        void Add(XlDVType Type, [Optional] object AlertStyle, [Optional] object Operator, [Optional] object Formula1, [Optional] object Formula2);

        void Delete();
    }

    /// <summary>One rule, shared by the cells it was added to.</summary>
    internal sealed class ValidationRule
    {
        public XlDVType Type;
        public int AlertStyle = (int)XlDVAlertStyle.xlValidAlertStop, Operator = (int)XlFormatConditionOperator.xlBetween;
        public string Formula1, Formula2, ErrorMessage = "", ErrorTitle = "", InputMessage = "", InputTitle = "";
        public bool IgnoreBlank = true, InCellDropdown = true, ShowError = true, ShowInput = true;
    }

    public class ValidationClass : Validation
    {
        internal const string Key = "Validation";
        private readonly RangeClass _range;

        internal ValidationClass(RangeClass range)
        {
            _range = range;
        }

        private ValidationRule Rule => RuleOrNull ?? throw A1.Error("The cells have no data validation.");

        public int Type => (int)Rule.Type;
        public int AlertStyle => Rule.AlertStyle;
        public int Operator => Rule.Operator;
        public string Formula1 => Rule.Formula1;
        public string Formula2 => Rule.Formula2;
        /// <summary>The rule of the range's first cell; null without one, whose texts read as null.</summary>
        private ValidationRule RuleOrNull => _range.Sheet.Peek(_range.Row1, _range.Column1).Formats?.TryGetValue(Key, out object rule) == true ? rule as ValidationRule : null;

        public string ErrorMessage { get => RuleOrNull?.ErrorMessage; set => Rule.ErrorMessage = value; }
        public string ErrorTitle { get => RuleOrNull?.ErrorTitle; set => Rule.ErrorTitle = value; }
        public string InputMessage { get => RuleOrNull?.InputMessage; set => Rule.InputMessage = value; }
        public string InputTitle { get => RuleOrNull?.InputTitle; set => Rule.InputTitle = value; }
        public bool IgnoreBlank { get => Rule.IgnoreBlank; set => Rule.IgnoreBlank = value; }
        public bool InCellDropdown { get => Rule.InCellDropdown; set => Rule.InCellDropdown = value; }
        public bool ShowError { get => Rule.ShowError; set => Rule.ShowError = value; }
        public bool ShowInput { get => Rule.ShowInput; set => Rule.ShowInput = value; }

        public bool Value
        {
            get
            {
                var rule = Rule;
                object value = _range.Sheet.Peek(_range.Row1, _range.Column1).Constant;
                if (value == null)
                    return rule.IgnoreBlank;
                if (rule.Type == XlDVType.xlValidateList)
                    return (rule.Formula1 ?? "").Split(',').Any(item => string.Equals(item.Trim(), Convert.ToString(value, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase));
                if (rule.Type == XlDVType.xlValidateInputOnly || rule.Type == XlDVType.xlValidateCustom)
                    return true;
                double number = rule.Type == XlDVType.xlValidateTextLength ? Convert.ToString(value).Length : value is double d ? d : double.NaN;
                return Compare(number, rule.Operator, Bound(rule.Formula1), Bound(rule.Formula2));
            }
        }

        private static double Bound(string formula)
        {
            return double.TryParse((formula ?? "").TrimStart('='), NumberStyles.Float, CultureInfo.InvariantCulture, out double bound) ? bound : double.NaN;
        }

        private static bool Compare(double value, int op, double first, double second)
        {
            switch ((XlFormatConditionOperator)op)
            {
                case XlFormatConditionOperator.xlBetween: return value >= first && value <= second;
                case XlFormatConditionOperator.xlNotBetween: return value < first || value > second;
                case XlFormatConditionOperator.xlEqual: return value == first;
                case XlFormatConditionOperator.xlNotEqual: return value != first;
                case XlFormatConditionOperator.xlGreater: return value > first;
                case XlFormatConditionOperator.xlLess: return value < first;
                case XlFormatConditionOperator.xlGreaterEqual: return value >= first;
                default: return value <= first;
            }
        }

        public void Add(XlDVType Type, [Optional] object AlertStyle, [Optional] object Operator, [Optional] object Formula1, [Optional] object Formula2)
        {
            if (_range.GetFormat(Key) != null)
                throw A1.Error("Add method of Validation class failed: the cells have a rule.");
            var rule = new ValidationRule { Type = Type, Formula1 = Convert.ToString(A1.Given(Formula1), CultureInfo.InvariantCulture), Formula2 = Convert.ToString(A1.Given(Formula2), CultureInfo.InvariantCulture) };
            if ((Type == XlDVType.xlValidateList || Type == XlDVType.xlValidateCustom) && string.IsNullOrEmpty(rule.Formula1))
                throw A1.Error("Add method of Validation class failed: the rule needs Formula1.");
            rule.AlertStyle = A1.ToInt(AlertStyle, rule.AlertStyle);
            rule.Operator = A1.ToInt(Operator, rule.Operator);
            _range.SetFormat(Key, rule);
        }

        public void Delete()
        {
            _range.SetFormat(Key, null);
        }
    }
}
