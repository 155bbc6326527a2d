using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    /// <summary>
    /// Base of the application's one-way value converters: a converter overrides Convert, and
    /// ConvertBack where it converts back; otherwise the binding gets no value back.
    /// </summary>
    public abstract class BaseConverter : IValueConverter
    {
        public abstract object Convert(object value, Type targetType, object parameter, CultureInfo culture);

        public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return DependencyProperty.UnsetValue;
        }
    }
}
