#region Using Directives

using System;
using System.Globalization;
using System.Windows.Data;

#endregion

namespace ZalleVia
{
    /// <summary>
    /// Binds one enum value to a radio-button style bool. ConverterParameter names the enum member
    /// to compare against.
    /// </summary>
    public class DoNotDisableAddinListToBoolConverter : IValueConverter
    {
        // This is a converter to use with xaml BINDINGS
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null || parameter == null)
            {
                return false;
            }
            // Compares names as text ignoring case, so the parameter has to match the enum
            // member's name.
            return value.ToString().Equals(parameter.ToString(), StringComparison.InvariantCultureIgnoreCase);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is bool && (bool)value)
            {
                // Unchecking gives back Binding.DoNothing, so a control that is unchecked leaves
                // the value as it is.
                return Enum.Parse(targetType, parameter.ToString());
            }
            return Binding.DoNothing;
        }
    }
}
