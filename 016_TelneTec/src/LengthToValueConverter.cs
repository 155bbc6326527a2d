using System;
using System.Collections;
using System.Globalization;
using System.Windows.Data;

namespace TelneTec
{
    /// <summary>
    /// One-way converter that maps the length of a bound string or collection to one of two values
    /// set from XAML: TrueValue when it has at least one item or character, else FalseValue (also
    /// for null and for anything else).
    /// </summary>
    public class LengthToValueConverter<T> : IValueConverter
    {
        public T TrueValue { get; set; }

        public T FalseValue { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            int length = 0;
            if (value is string)
                length = ((string)value).Length;
            else if (value is ICollection)
                length = ((ICollection)value).Count;

            return length > 0 ? TrueValue : FalseValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
