/*
 * Maps a boolean binding value to one of two configurable values of type T, with closed subclasses
 * so XAML can declare visibility, text or style variants and set TrueValue and FalseValue as
 * properties. Conversion runs one way only.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace PelvaRio
{
    public class BoolToValueConverter<T>: IValueConverter
    {
        public T TrueValue { get; set; }

        public T FalseValue { get; set; }

        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Any input that is not a bool, including null, is treated as false and yields
            // FalseValue.
            bool realValue = false;
            if (value is bool)
                realValue = (bool)value;

            return realValue ? TrueValue : FalseValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        #endregion
    }

    public class BoolToVisibilityConverter : BoolToValueConverter<Visibility> { }

    public class BoolToTextConverter : BoolToValueConverter<string> { }

    public class BoolToStyleConverter : BoolToValueConverter<Style> { }
}
