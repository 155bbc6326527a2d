using System;
using System.Linq;
using System.Windows;
using System.Windows.Data;

using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    /// <summary>
    /// Represents an <see cref="IMultiValueConverter" /> that converts a set of booleans into another value by evaluating an arbitrary predicate
    /// function on the booleans and then returning a value based on a boolean return value form the predicate.
    /// </summary>
    /// <remarks>
    /// This class allows implementors to treat the boolean results of their predicate function to throw away the "true" or "false" notion,
    /// and instead treat <see cref="TrueResult" /> or <see cref="FalseResult" /> as the positive or negative results of the evaluation.
    /// </remarks>
    public abstract class BooleanPredicateMulitConverter : IMultiValueConverter
    {
        protected BooleanPredicateMulitConverter()
        {
            TrueResult = true;
            FalseResult = false;
        }

        /// <summary>
        /// The return value if the unary predicate function evaluates to true.
        /// </summary>
        public object TrueResult { get; set; }

        /// <summary>
        /// The return value if the unary predicate function evaluates to false.
        /// </summary>
        public object FalseResult { get; set; }

        /// <summary>
        /// Computes a reduction of predicate on <paramref name="values" />/
        /// </summary>
        /// <param name="values">The input booleans (not <c>null</c>).</param>
        /// <returns>The result of the predicate.</returns>
        protected abstract bool ConvertPredicate(object[] values);

        public object Convert(object[] values,
                              Type targetType, object parameter,
                              System.Globalization.CultureInfo culture)
        {
            if (values == null)
            {
                // Each failed check returns UnsetValue instead of throwing, so the binding falls
                // back rather than the view breaking.
                Log.WarnFormat("{{{0}}}: input array is null", this);
                return DependencyProperty.UnsetValue;
            }

            if (targetType == null)
            {
                Log.WarnFormat("{{{0}}}: target type is null", this);
                return DependencyProperty.UnsetValue;
            }

            // Return unset, if any input is unset
            if (values.Any(v => v == DependencyProperty.UnsetValue))
            {
                Log.DebugFormat("{{{0}}}: DependencyProperty.UnsetValue input", this);
                return DependencyProperty.UnsetValue;
            }

            // Validate inputs are boolean
            if (values.Any(v => !(v is bool)))
            {
                Log.WarnFormat("{{{0}}}: non-boolean input", this);
                return DependencyProperty.UnsetValue;
            }

            var result = ConvertPredicate(values) ? TrueResult : FalseResult;
            // A null result skips the type check and is returned as is.
            var resultType = result == null ? null : result.GetType();
            // TrueResult and FalseResult are settable to any object, so a result the target cannot
            // hold, such as a string for a Visibility target, is rejected.
            if (resultType != null && !targetType.IsAssignableFrom(resultType))
            {
                Log.WarnFormat("{{{0}}}: result is the wrong type; expected '{1}', got '{2}'", this, targetType, resultType);
                return DependencyProperty.UnsetValue;
            }

            return result;
        }

        public object[] ConvertBack(object value,
                                    System.Type[] targetTypes,
                                    object parameter,
                                    System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        private static readonly ILog Log = LogManager.GetLogger(typeof(BooleanPredicateMulitConverter));
    }
}
