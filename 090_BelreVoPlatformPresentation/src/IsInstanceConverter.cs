/*
 * A one-way value converter that reports whether a bound value is an instance of the Type given as
 * the converter parameter.
 */
namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    /// <summary>
    /// Converts an object to a bool if it is of a certain type.
    /// </summary>
    [ValueConversion(typeof(object), typeof(bool))]
    internal class IsInstanceConverter : 
        IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Returns UnsetValue when the target cannot take a bool or the parameter is not a
            // Type. A null value gives false. An instance of a subclass gives true; for example, a
            // Button checked against Control.
            if (!targetType.IsAssignableFrom(typeof(bool)) || !(parameter is Type))
            {
                return DependencyProperty.UnsetValue;
            }

            return value != null && ((Type)parameter).IsAssignableFrom(value.GetType());
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Converting back is not supported, and UnsetValue is returned for every input.
            return DependencyProperty.UnsetValue;
        }
    }
}
