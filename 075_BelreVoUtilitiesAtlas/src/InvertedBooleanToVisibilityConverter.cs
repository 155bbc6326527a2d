/*
 * Maps a bool to Visibility the inverse of the usual way: true collapses the element and false
 * shows it. The conversion runs one way only.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Utilities.Atlas
{

    public class InvertedBooleanToVisibilityConverter : IValueConverter
    {

        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is bool)
            {
                return ((bool)value) ? Visibility.Collapsed : Visibility.Visible;
            }
            // Any non-bool value, including null, is returned unchanged rather than being
            // converted to a Visibility.
            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
        #endregion

    }

}
