namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Collections;
    using System.Globalization;
    using System.Windows.Data;

    /// <summary>
    ///     Provides a converter which can convert any <see cref="object"/> value into a single item enumeration.
    /// </summary>
    [ValueConversion(typeof(object), typeof(IEnumerable))]
    public class SingletonListConverter : BaseConverter
    {
        #region IValueConverter Implementations

        /// <summary>
        ///     Converts an <see cref="object"/> value to an <see cref="object"/> value.
        /// </summary>
        /// <param name="value">The <see cref="object"/> value to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>An <see cref="IEnumerable"/> </returns>
        public override object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // Null is wrapped as well, giving a one-element array holding null rather than an
            // empty list; targetType is ignored.
            return new[] { value };
        }
        
        #endregion
    }
}
