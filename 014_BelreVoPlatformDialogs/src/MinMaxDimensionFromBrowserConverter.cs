namespace BelreVo.Platform.Dialogs
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;

    /// <summary>
    /// We need the height or width to include space covered by the dialog borders. This class is responsible for converting the actual 
    /// height or width of the browser contents into something that can be used for the max & min height or width of the browser window.
    /// </summary>
    internal sealed class MinMaxDimensionFromBrowserConverter : IMultiValueConverter
    {
        /// <summary>
        /// Gets or sets the amount of extra padding to include within dialog window size calculations.
        /// </summary>
        public double Extra { get; set; }

        /// <summary>
        /// Converter method for use with MultiBindings in WPF
        /// </summary>
        /// <param name="values">Specifies value and thickness.</param>
        /// <param name="targetType">Type of target value. We expect a Double or Int32.</param>
        /// <param name="parameter">Either "Width" or "Height" indicating which value to adjust</param>
        /// <param name="culture">WPF parameter.</param>
        /// <returns>double value indicating the size to use for the dialog window</returns>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // A null parameter becomes an empty string here, which falls to the default case and
            // throws.
            string param = System.Convert.ToString(parameter);
            // An unboxing cast, so values[0] must be a boxed double; an int or
            // DependencyProperty.UnsetValue before the binding resolves throws
            // InvalidCastException rather than converting.
            double val = (double)values[0];
            // Same rule for values[1]: it must be a boxed Thickness, so the binding order is value
            // first, border thickness second.
            var thickness = (Thickness)values[1];

            // Need to add the space for the window borders
            return this.CalculateWindowSize(val, thickness, param);
        }

        /// <summary>
        /// (OneWayToSource) only
        /// </summary>
        /// <param name="value">has no meaning right now.</param>
        /// <param name="targetTypes">has no meaning right now.</param>
        /// <param name="parameter">has no meaning right now.</param>
        /// <param name="culture">has no meaning right now.</param>
        /// <returns>Two unset values.</returns>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            // Returning UnsetValue for both sources leaves the browser size and thickness
            // untouched when the window size changes.
            return new[] { DependencyProperty.UnsetValue, DependencyProperty.UnsetValue };
        }

        /// <summary>
        /// Helper method for adjusting the dialog window size to account for the border space
        /// </summary>
        /// <param name="val">
        /// size of the "background" element without the border.
        /// </param>
        /// <param name="thickness">
        /// thickness values of the border
        /// </param>
        /// <param name="parameter">
        /// whether we're doing width or height
        /// </param>
        /// <returns>
        /// sum "val", "thickness", and "Extra"
        /// </returns>
        public double CalculateWindowSize(double val, Thickness thickness, string parameter)
        {

            // Matching is case-sensitive and exact, so "height" or "Width " are rejected with an
            // ArgumentException.
            switch (parameter)
            {
                case "Height":
                    // Example: content 400, border Top 5 and Bottom 5, Extra 10 gives a window
                    // height of 420.
                    return val + thickness.Top + thickness.Bottom + this.Extra;
                case "Width":
                    return val + thickness.Left + thickness.Right + this.Extra;
                default:
                    throw new ArgumentException("Invalid parameter passed to multi converter", nameof(parameter));
            }
        }
    }
}
