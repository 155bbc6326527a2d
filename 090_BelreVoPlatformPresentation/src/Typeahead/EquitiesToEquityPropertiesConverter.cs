/*
 * One-way binding converter that splits a Mil item's tab-separated Description. It returns the
 * first field for parameter "Id", or the second field for "Name", which is the default when no
 * string parameter is given. Empty or missing fields, other parameters and non-Mil values yield
 * UnsetValue, so the binding uses its FallbackValue.
 */
namespace BelreVo.Platform.Presentation.Typeahead {
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    [ValueConversion(typeof(Mil), typeof(string))]
    public class EquitiesToEquityPropertiesConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) 
        {
            var item = value as Mil;

            if (item == null) 
                return DependencyProperty.UnsetValue;

            var p = parameter as string;

            if (p == null)
                p = "Name";

            // For a Description of "A\tB", Id gives "A" and Name gives "B".
            string[] components = item.Description.Split('\t');
            if (p == "Id") {
                if (components.Length > 0 && !string.IsNullOrEmpty(components[0]))
                    return components[0];
            }
            else if (p == "Name") {
                if (components.Length > 1 && !string.IsNullOrEmpty(components[1]))
                    return components[1];
            }

            return DependencyProperty.UnsetValue;
        }

        /// <summary>
        /// Binding back is not supported.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) 
        {
            return DependencyProperty.UnsetValue;
        }
    }
}
