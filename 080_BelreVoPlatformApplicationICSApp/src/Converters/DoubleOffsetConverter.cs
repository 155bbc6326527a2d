namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    /// <summary>
    ///     Provides a converter which can convert a <see cref="double"/> value with a specified offset
    /// </summary>
    [ValueConversion(typeof(double), typeof(double))]
    public class DoubleOffsetConverter : IValueConverter
    {
        #region Properties

        /// <summary>
        ///     Gets or sets the <see cref="double"/> which will result from conversion of an offset.
        /// </summary>
        public double Offset { get; set; }
        #endregion

        #region IValueConverter Implementations

        /// <summary>
        ///     Converts a <see cref="double"/> value to a <see cref="double"/> value.
        /// </summary>
        /// <param name="value">The <see cref="object"/> value to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>A resulting <see cref="object"/> value.</returns>
        public object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // Only a boxed double works; an int or a string value gives UnsetValue.
            if (!(value is double) ||
                targetType == null ||
                !targetType.IsAssignableFrom(typeof(double)))
            {
                return DependencyProperty.UnsetValue;
            }

            // For example, 100 with Offset 10 gives 110, and ConvertBack subtracts to restore 100.
            return (double)value + Offset;
        }

        /// <summary>
        ///     Converts an <see cref="double"/> value to an <see cref="double"/> value.
        /// </summary>
        /// <param name="value">The <see cref="object"/> value to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>A resulting <see cref="double"/> value.</returns>
        public object ConvertBack(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // ConvertBack uses the same checks as Convert, so the round trip holds only for double
            // targets.
            if (!(value is double) ||
                targetType == null ||
                !targetType.IsAssignableFrom(typeof(double)))
            {
                return DependencyProperty.UnsetValue;
            }

            return (double)value - Offset;
        }

        #endregion
    }
}
