/*
 * Converts between a stored settings string and a text box. The null-registry marker and any
 * non-string value display as an empty box, and an empty or null entry is written back as the
 * marker, so a cleared box is stored as the marker rather than an empty string.
 */
using System;
using System.Windows.Data;

namespace BelreVo.COIWidgets.CoiHook
{
    [ValueConversion(typeof(string), typeof(string))]
    public class CustomTextBoxNullRegistryConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            if (value is string str)
            {
                if (str == Constants.NullRegistryValue)
                {
                    return string.Empty;
                }

                return str;
            }

            return string.Empty;
        }

        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            if (value is string str && !string.IsNullOrEmpty(str))
            {
                return str;
            }

            return Constants.NullRegistryValue;
        }
    }
}
