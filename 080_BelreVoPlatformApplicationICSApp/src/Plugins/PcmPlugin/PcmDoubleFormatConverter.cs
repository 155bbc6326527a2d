/*
 * Formats a double for display: the NA.Val marker becomes "--", zero or magnitudes of at least 1
 * get two decimals, and smaller magnitudes get four.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.Application.Converters;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    [ValueConversion(typeof(Double), typeof(String))]
    public class PcmDoubleFormatConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (targetType != typeof(string))
            {
                return value;
            }

            double doubleValue;
            // The type check is exact, so a boxed int or decimal passes through unformatted, as
            // does any value bound to a non-string target.
            if (value.GetType() == typeof(double))
            {
                doubleValue = (double)value;
            }
            else
            {
                return value;
            }

            if (doubleValue == NA.Val)
                return "--";

            // For example, 12.3 gives "12.30", 0 gives "0.00" and -0.00456 gives "-0.0046".
            // ToString uses the thread's current culture, not the culture argument.
            if (doubleValue == 0 || Math.Abs(doubleValue) >= 1.0)
                return Math.Round(doubleValue, 2).ToString("F2");

            return Math.Round(doubleValue, 4).ToString("F4");            
        }

        public object ConvertBack(object value, Type targetType, object Parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
