using System;
using System.Text;
using System.Windows;
using System.Windows.Data;

using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    // Would like to use IValueConverter.ConverterParameter, but it's not a dependency
    // property and is only settable by way of an implicit style.  Having a public property
    // allows for more expressive widgets & templates.
    // Example:  <TextBlock Text="{Binding Path=LastPrice, Converter={x:Static Converters.NumberRoundingConverter}, ConverterParameter=4}" />
    // vs:       <TextBlock Text="{Binding Path=LastPrice, Converter={x:Static Converters.NumberRoundingConverter}}" />  <-- rounds to 2.
    // vs:       <TextBlock Text="{Binding Path=LastPrice, Converter={c:NumberRoundingConverter Digits=4}}" />  <--- rounds to 4, more expressive.
    internal class NumberRoundingConverter : BaseConverter
    {
        private int _digits = 2;
        public int Digits
        {
            get { return _digits; }
            set { _digits = value; }
        }

        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A converter parameter overrides Digits; an absent or unconvertible parameter
            // converts to NA and falls back to Digits.
            int digits = NaConvert.Convert<int>(parameter);
            if (digits == NA.Val)
                digits = _digits;

            double d;
            try
            {
                // Shouldn't be a string, but why not support it?
                d = (value is string) ? double.Parse((string)value) : System.Convert.ToDouble(value);
            }
            catch(Exception)
            {
                return DependencyProperty.UnsetValue;
            }

            // Math.Round uses banker's rounding: with 2 digits, 2.345 becomes 2.34 and 2.355
            // becomes 2.36.
            var result = Math.Round(d, digits);

            // If target is string, we want to use a precision conversion so we get correct string results:
            //   4.1 -> 4.10
            // Otherwise, it's totally value.ToString(), which equivalent to the identity conversion.
            if (targetType == typeof(string))
            {
                // For a string target, the fixed-point format keeps trailing zeros: 4.1 with
                // Digits 2 gives "4.10".
                return ((result == NA.Val) ? (string)NA.Val : result.ToString(String.Format("F{0}", digits)));
            }

            return result;
        }

        public override object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (targetType == typeof(string))
                return value.ToString();

            return System.Convert.ChangeType(value, targetType);
        }
    }
}
