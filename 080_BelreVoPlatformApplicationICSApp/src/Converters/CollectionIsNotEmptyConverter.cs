namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Collections;
    using System.Windows.Data;

    /// <summary>
    ///     Provides a converter which can convert an <see cref="ICollection"/> 'is not empty' state to a <see cref="bool"/> value.
    /// </summary>
    [ValueConversion(typeof(ICollection), typeof(bool))]
    public class CollectionIsNotEmptyConverter : BaseConverter
    {
        #region IValueConverter Implementations

        /// <summary>
        ///     Converts an <see cref="ICollection"/> into a <see cref="bool"/> value indicating whether it is not empty.
        /// </summary>
        /// <param name="value">The <see cref="ICollection"/> which may or may not be empty.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns><c>true</c> if the <see cref="ICollection"/> is not empty; otherwise, <c>false</c>.</returns>
        public override object Convert(
            object value,
            Type targetType,
            object parameter,
            System.Globalization.CultureInfo culture)
        {
            var collection = value as ICollection;
            if (collection == null)
            {
                // Null or a non-ICollection, such as a bare IEnumerable, gives UnsetValue rather
                // than false.
                return System.Windows.DependencyProperty.UnsetValue;
            }

            // Reads Count once per conversion, so a binding refreshes only when the bound value
            // itself changes.
            return collection.Count != 0;
        }

        #endregion
    }
}
