namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;

    /// <summary>
    /// This converter converts a <code>null</code> value to false, and all other values
    /// to true.  Meant to be used when implementing IValueconverter in XAML to see if
    /// value is <code>null</code> and making one control visible or not visible.
    /// </summary>
    public class NullToBoolConverter : BaseConverter
    {
        /// <summary>
        /// Overrides Convert from the BaseConverter class.
        /// </summary>
        /// <param name="value">The <code>object</code> to convert</param>
        /// <param name="targetType">Target type of the binding</param>
        /// <param name="parameter">extra parameters to conversion algorithm</param>
        /// <param name="culture">culture</param>
        /// <returns>true if the object is neither null nor an empty string</returns>
        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // An empty string counts as null, so "" gives false; whitespace gives true.
            return value != null && !value.Equals(string.Empty);
        }
    }
}
