/*
 * Shows an enum value as the text from its GetDisplayDescription extension. Any non-enum value,
 * including null, leaves the binding unset.
 */
using System;
using System.Windows;
using System.Windows.Data;

using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    [ValueConversion(typeof(Enum), typeof(string))]
    public class EnumToDisplayDescriptionConverter : BaseConverter
    {
        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var e = value as Enum;
            if (e != null)
            {
                // targetType is not checked, so the description is returned whatever the binding
                // target type is.
                return e.GetDisplayDescription();
            }
            return DependencyProperty.UnsetValue;
        }
    }
}
