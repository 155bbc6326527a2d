using System;
using System.Windows;
using System.Windows.Data;
using log4net;

namespace BelreVo.Platform.Presentation.Converters
{
    /// <summary>
    /// Converts a value to <see cref="EqualResult"/> is the value equal the parameter; otherwise, it converts to
    /// <see cref="NotEqualResult"/>.
    /// </summary>
    /// <QualityBand>Preview</QualityBand>
    [ValueConversion(typeof(object),typeof(object))]
    internal class EqualityConverter : IValueConverter
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(EqualityConverter));

        /// <summary>
        /// Initializes a new instance of the <see cref="EqualityConverter"/> class.
        /// </summary>
        public EqualityConverter()
        {
            EqualResult = true;
            NotEqualResult = false;
        }

        /// <summary>
        /// Gets/sets the value result to return if the value equals the parameter.
        /// </summary>
        public object EqualResult { get; set; }

        /// <summary>
        /// Gets/sets the value result to return if the value does not equal the parameter.
        /// </summary>
        public object NotEqualResult { get; set; }

        /// <summary>
        /// Converts a value to <see cref="EqualResult"/> is the value equal the parameter; otherwise, it converts to
        /// <see cref="NotEqualResult"/>.
        /// </summary>
        /// <param name="value">The value to be compaired.</param>
        /// <param name="targetType">Expected type of the binding.</param>
        /// <param name="parameter">The to compair agenst.</param>
        /// <param name="culture">Culture info.</param>
        /// <returns><see cref="EqualResult"/> when <paramref name="value"/> equals <paramref name="parameter"/></returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Without a target type the result type cannot be checked, so the binding falls back
            // to its default.
            if (targetType == null)
            {
                Log.WarnFormat("{{{0}}}: target type is null", this);
                return DependencyProperty.UnsetValue;
            }

            // static object.Equals, so two nulls count as equal and boxed values are compared by
            // value.
            var equals = Equals(value, parameter);
            var result = equals ? EqualResult : NotEqualResult;
            // A null result cannot be assigned to a value-type target such as bool or Visibility.
            if (result == null && targetType.IsValueType)
            {
                Log.WarnFormat("{{{0}}}: result is null and target type is a value type", this);
                return DependencyProperty.UnsetValue;
            }

            var resultType = result == null ? null : result.GetType();
            // A result that does not fit the target, such as the default bool for a Visibility
            // target, is rejected rather than passed on.
            if (resultType != null && !targetType.IsAssignableFrom(resultType))
            {
                Log.WarnFormat("{{{0}}}: result is the wrong type; expected '{1}', got '{2}'", this, targetType, resultType);
                return DependencyProperty.UnsetValue;
            }

            // The guard avoids formatting the arguments when debug logging is off.
            if (Log.IsDebugEnabled)
            {
                Log.DebugFormat("{{{0}}}: Converting Equals('{1}', '{2}'); Equals: '{3}'; Result: '{4}'", this, value, parameter, equals, result);
            }

            return result;
        }

        /// <summary>
        /// Not implemented.
        /// </summary>
        /// <returns><see cref="DependencyProperty.UnsetValue"/></returns>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return DependencyProperty.UnsetValue;
        }
    }
}
