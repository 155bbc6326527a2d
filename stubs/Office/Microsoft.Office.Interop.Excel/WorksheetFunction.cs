// Stands in for Office (Excel): the worksheet functions callers run from code (Application.WorksheetFunction).
using System;
using System.Globalization;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("F6C1DAC9-0835-4E53-8F87-108C98FFE1CC")]
    public interface WorksheetFunction
    {
        /// <summary>TEXT(value, format): a number shown in a number format ("0.00", "#,##0", "0%") or a date
        /// format ("m/d/yyyy"); text, and the General format, come back as they are.</summary>
        string Text(object Arg1, object Arg2);

        /// <summary>ISERROR(value): whether the value is one of Excel's error values (an ErrorWrapper, or the
        /// Int32 code of #NULL! to #N/A that a cell's value holds).</summary>
        bool IsError(object Arg1);

        /// <summary>COUNTA(value): the cells of a range that hold a value; another value given counts one.</summary>
        double CountA(object Arg1);
    }

    public class WorksheetFunctionClass : WorksheetFunction
    {
        public bool IsError(object Arg1) => Arg1 is ErrorWrapper || (Arg1 is int code && code >= -2146826288 && code <= -2146826246);

        public double CountA(object Arg1) => Arg1 is RangeClass range ? range.CountNonEmpty() : A1.Given(Arg1) == null ? 0 : 1;

        public string Text(object Arg1, object Arg2)
        {
            string format = Convert.ToString(A1.Given(Arg2), CultureInfo.InvariantCulture) ?? "";
            object value = A1.Given(Arg1);
            if (!(value is IConvertible) || !double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out double number)
                || format.Length == 0 || format.Equals("General", StringComparison.OrdinalIgnoreCase))
                return Convert.ToString(value, CultureInfo.CurrentCulture);
            if (format.IndexOfAny(new[] { '0', '#' }) < 0 && format.IndexOfAny(new[] { 'd', 'y' }) >= 0)
                return DateTime.FromOADate(number).ToString(format.Replace('m', 'M'), CultureInfo.CurrentCulture);
            return number.ToString(format, CultureInfo.CurrentCulture);
        }
    }
}
