using System;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.Presentation
{

    /// <summary>
    /// IMultiValueConverter that executes a generic function for conversion operations.
    /// </summary>
    /// <typeparam name="I0">the first input type</typeparam>
    /// <typeparam name="I1">the second input type</typeparam>
    /// <typeparam name="O">the output type</typeparam>
    internal class DelegateConverter<I0, I1, O> : IMultiValueConverter
    {

        /// <summary>
        /// Takes the two bound values in array order: values[0] as I0 and values[1] as I1.
        /// </summary>
        private readonly Func<I0, I1, O> _ForwardConverter;

        /// <summary>
        /// Constructs a new DelegateConverter with the specified forward conversion function.
        /// </summary>
        /// <param name="forward">the function to use for conversions</param>
        internal DelegateConverter(Func<I0, I1, O> forward)
        {
            // The delegate is checked once here so Convert can call it without a null test.
            if (forward == null)
            {
                throw new ArgumentNullException("forward");
            }
            _ForwardConverter = forward;
        }

        /// <summary>
        /// Converts the specified values using the underlying conversion function.
        /// </summary>
        /// <param name="values">the array containing two objects that represent the values being converted</param>
        /// <param name="targetType">the expected type of output</param>
        /// <param name="parameter">the optional parameter (not used)</param>
        /// <param name="culture">the optional culture info (not used)</param>
        /// <returns>the converted object or DependencyProperty.UnsetValue to indicate no conversion is possible</returns>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Validate input parameters
            if (values == null || values.Length != 2 || !(values[0] is I0) || !(values[1] is I1) ||
                           targetType == null || !targetType.IsAssignableFrom(typeof(O)))
            {
                // Any missing or mistyped input, or a target type that cannot hold O, yields
                // UnsetValue so the binding falls back instead of receiving a wrong value.
                return DependencyProperty.UnsetValue;
            }
            // Exceptions from the delegate are swallowed here; a throwing function looks the same
            // to the binding as invalid input.
            try
            {
                // Invoke the conversion function
                return _ForwardConverter((I0)values[0], (I1)values[1]);
            }
            catch
            {
                // Exceptions are not bubbled up, instead we tell WPF to ignore the binding
                return DependencyProperty.UnsetValue;
            }

        }

        // not used
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            // Returning null means two-way bindings through this converter cannot push values back
            // to their sources.
            return null;
        }
    }
}
