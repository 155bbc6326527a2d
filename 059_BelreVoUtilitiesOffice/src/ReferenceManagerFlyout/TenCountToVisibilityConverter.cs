/*
 * Maps an integer count to scrollbar visibility for bindings: 9 or less hides the scrollbar, 10
 * and above shows it. Converting back is not supported.
 */
using System;
using System.Globalization;
using System.Windows.Controls;
using System.Windows.Data;

namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    internal class TenCountToVisibilityConverter: IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return ((int)value <= 9) ? ScrollBarVisibility.Hidden : ScrollBarVisibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
