/*
 * One-way WPF converter multiplying the bound value by the converter parameter, both read as
 * doubles in the given culture; value 0.5 with parameter 200 yields 100. Converting back is not
 * supported.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace BelreVo.QRLib.UI
{
    public class PercentageConverter : IValueConverter
    {
        #region IValueConverter Members
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return System.Convert.ToDouble(value, culture) * System.Convert.ToDouble(parameter, culture);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
        #endregion
    }
}
