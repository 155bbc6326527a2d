/*
 * Returns the largest bound value when it fits the binding's target type, and an unset value
 * otherwise, including when comparison fails. Converting back returns null.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    public class MaxValueConverter : IMultiValueConverter
    {
        public object Convert(object[] values,
            Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            if (values == null || targetType == null || values.Length == 0)
            {
                return DependencyProperty.UnsetValue;
            }

            try
            {
                // Max compares with the default object comparer, so mixed types such as an int and
                // a double throw and end in the catch. Null entries are skipped.
                var max = values.Max();

                // For a value-type target this is its default, such as 0 for int. A reference-type
                // target yields null.
                var def = targetType.IsValueType ? Activator.CreateInstance(targetType) : null;
                // Object == compares references, so this branch is taken only when both are null:
                // every input is null and the target is a reference type.
                if (max == def)
                {
                    return max;
                }
                if (max != null && targetType.IsAssignableFrom(max.GetType()))
                {
                    return max;
                }

                return DependencyProperty.UnsetValue;
            }
            catch
            {
                return DependencyProperty.UnsetValue;
            }
        }

        public object[] ConvertBack(object value,
                            System.Type[] targetTypes,
                            object parameter,
                            System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
