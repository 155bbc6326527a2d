using System;
using System.Globalization;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    /// <summary>
    /// Negates a bool both ways (a controlled parameter disables its own content).
    /// </summary>
    [ValueConversion(typeof(bool), typeof(bool))]
    public class InvertBooleanConverter : BaseConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return !(value is bool && (bool)value);
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return Convert(value, targetType, parameter, culture);
        }
    }
}
