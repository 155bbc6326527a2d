/*
 * Does the same tab split for MqForex items, returning field one for "Id" and field two for
 * "Name". Unlike the Mil converter, it returns empty fields as empty strings instead of
 * UnsetValue.
 */
namespace BelreVo.Platform.Presentation.Typeahead {
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    [ValueConversion(typeof(MqForex), typeof(string))]
    internal class ForexToForexPropertiesConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
            var item = value as MqForex;

            if (item == null)
                return DependencyProperty.UnsetValue;

            var p = parameter as string;

            if (p == null)
                p = "Name";

            string[] components = item.Description.Split('\t');
            if (p == "Id") {
                // Split returns at least one element, so the Id case yields the first field
                // whenever Description is not null, even when that field is empty.
                if (components[0] != null)
                    return components[0];
            }
            else if (p == "Name") {
                if (components.Length > 1 && components[1] != null)
                    return components[1];
            }

            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
            return DependencyProperty.UnsetValue;
        }
    }
}
