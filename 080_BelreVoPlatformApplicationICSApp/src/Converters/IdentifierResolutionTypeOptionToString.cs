/*
 * Displays an IdentifierResolutionTypeOption as the text from its GetDescription extension.
 * Converting back throws NotImplementedException.
 */
using System;
using System.Diagnostics.Contracts;
using System.Windows.Data;

using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    [ValueConversion(typeof(IdentifierResolutionTypeOption), typeof(string))]
    public class IdentifierResolutionTypeOptionToString : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // States a string target as a precondition through Code Contracts.
            Contract.Requires(targetType == typeof (string));
            // The direct cast throws on null, or on a value of any other type, instead of
            // returning an unset value.
            return ((IdentifierResolutionTypeOption) value).GetDescription();
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
