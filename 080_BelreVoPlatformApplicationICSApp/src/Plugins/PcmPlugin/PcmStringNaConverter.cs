/*
 * Replaces the literal "@NA" with "--" for string targets and returns every other value unchanged.
 * ConvertBack yields null for any input, so the converter suits one-way bindings.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using BelreVo.Platform.Application.ICS.Application.Converters;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    [ValueConversion(typeof(string), typeof(string))]
    public class PcmStringNaConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (targetType != typeof(string))
            {
                return value;
            }

            // A null value casts to null, fails the comparison and is returned as is.
            if ("@NA" == (string) value)
            {
                return "--";
            }
            return value;
        }

        public object ConvertBack(object value, Type targetType, object Parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
