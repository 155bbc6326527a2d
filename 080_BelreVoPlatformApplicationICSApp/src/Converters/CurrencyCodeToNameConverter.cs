namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Windows;
    using General;

    /// <summary>
    /// Converts a currency code into a readable name
    /// </summary>
    public class CurrencyCodeToNameConverter : BaseConverter
    {
        /// <summary>
        /// Converts a currency code into a readable name
        /// </summary>
        /// <param name="value">The currency code</param>
        /// <param name="targetType">target type of the binding</param>
        /// <param name="parameter">unused</param>
        /// <param name="culture">System.Globalization.CultureInfo</param>
        /// <returns>readable name for currency</returns>
        public override object Convert(object value,
            Type targetType,
            object parameter,
            System.Globalization.CultureInfo culture)
        {
            var currencyCode = value as string;
            // Only string input is converted; null or any other type gives UnsetValue rather than
            // an empty name.
            if (currencyCode == null)
            {
                return DependencyProperty.UnsetValue;
            }

            return CurrencyTools.GetNameFromCode(currencyCode);
        }

        /// <summary>
        /// Converts readable name back to currency code
        /// </summary>
        /// <param name="value">readable name for currency</param>
        /// <param name="targetType">target type of the binding</param>
        /// <param name="parameter">unused</param>
        /// <param name="culture">System.Globalization.CultureInfo</param>
        /// <returns>The currency code</returns>
        public override object ConvertBack(object value,
            Type targetType,
            object parameter,
            System.Globalization.CultureInfo culture)
        {
            var currencyName = value as string;
            // Any string is passed on to GetCodeFromName, including names with no known code.
            if (currencyName == null)
            {
                return DependencyProperty.UnsetValue;
            }

            return CurrencyTools.GetCodeFromName(currencyName);
        }
    }
}
