/*
 * Converts a bool binding value to Visibility: true gives Visible and false gives Collapsed. Any
 * non-bool value, including null, is returned unchanged. ConvertBack throws, so the converter only
 * suits one-way bindings.
 */
namespace BelreVo.SDM.Lib.Utilities
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    public class BooleanToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is bool)
            {
                return (bool)value ? Visibility.Visible : Visibility.Collapsed;
            }
            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
