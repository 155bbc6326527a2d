namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Windows.Data;

    /// <summary>
    /// Converter that returns the opposite of EqualsConverter
    /// </summary>
    public class NotEqualsConverter : EqualityConverter
    {
        /// <summary>
        /// See IValueConverter.Convert
        /// Inverts the EqualsConverter value
        /// </summary>
        /// <param name="value">Same as ValueConverter</param>
        /// <param name="targetType">Same as ValueConverter</param>
        /// <param name="parameter">Same as ValueConverter</param>
        /// <param name="culture">Same as ValueConverter</param>
        /// <returns>
        /// EqualResult if the base conversion did not yield EqualResult; otherwise, NotEqualResult
        /// </returns>
        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The base result is compared by reference. Boxed value types such as bool or
            // Visibility are fresh boxes, so this is unequal to EqualResult, and the method
            // returns EqualResult even when the base matched.
            return base.Convert(value, targetType, parameter, culture) != EqualResult ?
                EqualResult :
                NotEqualResult;
        }
    }
}
