/*
 * Combines several boolean binding values into one result: TrueValue unless some value is a bool
 * false. Concrete subclasses fix the two results in their constructors, since the base fields are
 * protected rather than settable from XAML.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace PelvaRio
{
    public class MultiBoolToValueConverter<T> : IMultiValueConverter
    {
        protected T TrueValue;
        protected T FalseValue;
        
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            foreach (var v in values)
            {
                // Values that are not bool, such as null, are ignored, so an empty or all-non-bool
                // array yields TrueValue.
                if (v is bool && !(bool)v)
                {
                    return FalseValue;
                }
            }

            return TrueValue;
        }

        public object[] ConvertBack(object value, Type[] targetType, object parameter, CultureInfo culture) { throw new NotImplementedException(); }
    }

    public class MultiBoolToVisibilityConverter : MultiBoolToValueConverter<Visibility>
    {
        public MultiBoolToVisibilityConverter()
        {
            TrueValue = Visibility.Visible;
            FalseValue = Visibility.Collapsed;
        }
    }

    public class MultiBoolToBoolConverter : MultiBoolToValueConverter<bool>
    {
        public MultiBoolToBoolConverter()
        {
            TrueValue = true;
            FalseValue = false;
        }
    }
}
