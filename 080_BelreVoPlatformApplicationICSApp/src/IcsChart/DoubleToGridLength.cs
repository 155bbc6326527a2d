using System;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// Represents the DoubleToGridLength
    /// </summary>
    public class DoubleToGridLength : IValueConverter
    {
        /// <summary>
        /// Represents the Convert method
        /// </summary>
        /// <param name="value">The value</param>
        /// <param name="targetType">The targetType</param>
        /// <param name="parameter">The parameter</param>
        /// <param name="culture">the culture info</param>
        /// <returns>System.Object</returns>
        public Object Convert(Object value, Type targetType, Object parameter, System.Globalization.CultureInfo culture)
        {
            // Only a double is accepted; any other value type throws InvalidCastException.
            var input = (double)value;
            // -1 marks automatic sizing, so the column or row fits its content.
            if (input == -1)
            {
                return new GridLength(1, GridUnitType.Auto);
            }

            // Any other value, including 0, becomes a fixed pixel length.
            return new GridLength(input);
        }

        /// <summary>
        /// Represents the ConvertBack
        /// </summary>
        /// <param name="value">The value</param>
        /// <param name="targetType">The targetType</param>
        /// <param name="parameter">The parameter</param>
        /// <param name="culture">the culture info</param>
        /// <returns>System.Object</returns>
        public Object ConvertBack(Object value, Type targetType, Object parameter, System.Globalization.CultureInfo culture)
        {
            // Returns the numeric part only, so an Auto length comes back as 1, not -1.
            return ((GridLength)value).Value;
        }
    }
}
