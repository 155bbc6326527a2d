namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Globalization;
    using System.Windows;
    using IO;

    /// <summary>
    ///     Converts a <see cref="FilePathInfo"/> into an string (and vice versa).
    /// </summary>
    public class FilePathInfoToStringConverter : BaseConverter
    {
        #region IValueConverter Implementations

        /// <summary>
        ///     Converts a <see cref="FilePathInfo"/> into an string.
        /// </summary>
        /// <param name="value">The <see cref="FilePathInfo"/> to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>The <see cref="string"/> of the specified <see cref="FilePathInfo"/>.</returns>
        public override object Convert(
            object value,
            Type targetType,
            object parameter,
            CultureInfo culture)
        {
            // Only string targets are served; any other target type, or a value that is not a
            // FilePathInfo, including null, yields UnsetValue.
            if (!(value is FilePathInfo filePathInfo) || targetType != typeof(string))
            {
                return DependencyProperty.UnsetValue;
            }

            // There is no ConvertBack override here, so the reverse direction is whatever
            // BaseConverter provides.
            return filePathInfo.GetDisplayString();
        }

        #endregion
    }
}
