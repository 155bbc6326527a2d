namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using Core;
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    /// <summary>
    ///     Provides a converter which can convert a <see cref="Enum"/> value to its
    ///     corresponding description.
    /// </summary>
    [ValueConversion(typeof(Enum), typeof(string))]
    public class EnumToDescriptionConverter : BaseConverter
    {
        /// <summary>
        ///     Converts an <see cref="Enum"/> value into a <see cref="string"/>.
        /// </summary>
        /// <param name="value">The <see cref="Enum"/> value to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>A resulting <see cref="object"/> value.</returns>
        public override object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // Any enum type is accepted; all other values, including null, give UnsetValue, and
            // targetType is not checked.
            if (value is Enum enumValue)
            {
                return enumValue.GetDescription();
            }
            return DependencyProperty.UnsetValue;
        }
    }
}
