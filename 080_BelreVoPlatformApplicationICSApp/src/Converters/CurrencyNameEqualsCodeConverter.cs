namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Windows;
    using System.Windows.Data;
    using General;

    /// <summary>
    /// A Converter that convert from the name of a currency to a bool, depending on whether or not it
    /// equals a preset currency code
    /// </summary>
    public class CurrencyNameEqualsCodeConverter : DependencyObject, IValueConverter
    {
        /// <summary>
        /// An instance of the DependencyProperty CurrencyCodeConstant
        /// Use this on a dependency property to retrieve and set the code to be checked
        /// The data-binding is done on the CurrencyCodeConstant, not the currencyCodeConstantProperty
        /// </summary>
        public static readonly DependencyProperty currencyCodeConstantProperty =
            DependencyProperty.Register("CurrencyCodeConstant", typeof(string), typeof(CurrencyNameEqualsCodeConverter));

        /// <summary>
        /// Gets or sets the currency code to check against.
        /// </summary>
        public string CurrencyCodeConstant
        {
            get
            {
                // This is a DependencyObject so CurrencyCodeConstant can itself be data-bound.
                return (string)GetValue(currencyCodeConstantProperty);
            }

            set
            {
                SetValue(currencyCodeConstantProperty, value);
            }
        }

        /// <summary>
        /// Converts from the name of a currency to whether or not that currency equals a test currency
        /// takes the parameter currency as input, rather than value
        /// </summary>
        /// <param name="value">Unused.</param>
        /// <param name="targetType">target type of the binding</param>
        /// <param name="parameter">The name of the input currency</param>
        /// <param name="culture">System.Globalization.CultureInfo</param>
        /// <returns>True if the currency code equals the CurrencyCodeConstant, false otherwise.</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string currencyParam = parameter as string;
            // The value argument is ignored; the currency name must arrive as the string
            // ConverterParameter.
            if (CurrencyCodeConstant == null || currencyParam == null)
            {
                return DependencyProperty.UnsetValue;
            }

            // Compared with string ==, so the match is case-sensitive and ordinal.
            return CurrencyTools.GetCodeFromName(currencyParam) == CurrencyCodeConstant;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // One-way only.
            return DependencyProperty.UnsetValue;
        }
    }
}
