namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Windows;

    /// <summary>
    /// This converter returns true if the boolean value is equal to the converter parameter value
    /// </summary>
    public class CompareBoolValToParamConverter : BaseConverter
    {
        /// <summary>
        /// Implemented See BaseConverter.Convert
        /// </summary>
        /// <param name="value">Same as BaseConverter</param>
        /// <param name="targetType">Same as BaseConverter</param>
        /// <param name="parameter">boolean in string form</param>
        /// <param name="culture">Same as BaseConverter</param>
        /// <returns>
        /// true if the value equals the parameter; otherwise, false
        /// </returns>
        public override object Convert(object value,
            Type targetType,
            object parameter, 
            System.Globalization.CultureInfo culture)
        {
            bool checkAgainst;

            // The parameter is parsed from its text, so both "True" and a boxed bool work;
            // anything else gives UnsetValue.
            if (!bool.TryParse(parameter?.ToString(), out checkAgainst))
            {
                return DependencyProperty.UnsetValue;
            }

            // Only a bool value is checked; null or a bool? with no value gives UnsetValue.
            if (!(value is bool))
            {
                return DependencyProperty.UnsetValue;
            }

            var valueToCheck = (bool)value;

            return checkAgainst == valueToCheck;
        }

        /// <summary>
        /// Implemented See BaseConverter.Convert
        /// </summary>
        /// <param name="value">Same as BaseConverter</param>
        /// <param name="targetType">Same as BaseConverter</param>
        /// <param name="parameter">boolean in string form</param>
        /// <param name="culture">Same as BaseConverter</param>
        /// <returns>
        /// true if the value equals the parameter; otherwise, false
        /// </returns>
        public override object ConvertBack(object value,
            Type targetType,
            object parameter,
            System.Globalization.CultureInfo culture)
        {
            bool checkAgainst;

            // ConvertBack is symmetric, since comparing with true is the identity and comparing
            // with false negates.
            if (!bool.TryParse(parameter?.ToString(), out checkAgainst))
            {
                return DependencyProperty.UnsetValue;
            }

            if (!(value is bool))
            {
                return DependencyProperty.UnsetValue;
            }

            var valueToCheck = (bool)value;

            return checkAgainst == valueToCheck;
        }
    }
}
