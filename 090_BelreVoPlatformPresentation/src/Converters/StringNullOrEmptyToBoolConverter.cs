/*
 * Turns a string into a bool that is true when it is null or empty, with InvertResult flipping the
 * answer.
 */
using System;
using System.Globalization;

namespace BelreVo.Platform.Presentation.Converters
{
    [System.Windows.Data.ValueConversion(typeof(string), typeof(bool))]
    internal class StringNullOrEmptyToBoolConverter : InvertingValueConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value is accepted here, so string.IsNullOrEmpty decides null or emptiness:
            // null or "" gives true, "a" gives false.
            if (value != null && !(value is string))
            {
                // Any non-string input, such as the int 5, throws instead of being treated as
                // empty.
                throw new ArgumentException("value must be of type string");
            }

            var converted = string.IsNullOrEmpty(value as string);

            // With InvertResult set, "" gives false and "a" gives true.
            if (InvertResult)
            {
                converted = !converted;
            }

            return converted;
        }

        /// <summary>
        /// Only one-way conversion is supported; every convert-back call throws.
        /// </summary>
        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new InvalidOperationException("Cannot use StringNullOrEmptyToBoolConverter to convert back");
        }
    }
}
