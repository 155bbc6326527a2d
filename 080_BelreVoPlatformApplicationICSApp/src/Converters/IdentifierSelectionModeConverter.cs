namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Globalization;
    using System.Windows;
    using System.Windows.Data;
    using Controls;

    /// <summary>
    ///     Provides a converter which can convert an <see cref="IdentifierSelectionMode"/> value to and from any
    ///     <see cref="object"/> value and the compatible value.
    /// </summary>
    [ValueConversion(typeof(IdentifierSelectionMode), typeof(object))]
    public class IdentifierSelectionModeConverter : IValueConverter
    {
        #region Properties

        /// <summary>
        ///     Gets or sets the <see cref="object"/> which will result from conversion of
        ///     <see cref="IdentifierSelectionMode.Single"/>.
        /// </summary>
        /// <remarks>
        ///     Initialized to <c>false</c>.
        /// </remarks>
        public object SingleValue { get; set; }

        /// <summary>
        ///     Gets or sets the <see cref="object"/> which will result from conversion of
        ///     <see cref="IdentifierSelectionMode.Multiple"/>.
        /// </summary>
        /// <remarks>
        ///     Initialized to <c>true</c>.
        /// </remarks>
        public object MultipleValue { get; set; }

        #endregion

        #region Construction

        /// <summary>
        ///     Initializes a new instance of the <see cref="IdentifierSelectionModeConverter"/> class.
        /// </summary>
        public IdentifierSelectionModeConverter()
        {
            // Defaults let a bool target such as a CheckBox IsChecked reflect Multiple mode
            // without any setup.
            SingleValue = false;
            MultipleValue = true;
        }

        #endregion

        #region IValueConverter Implementations

        /// <summary>
        ///     Converts an <see cref="IdentifierSelectionMode"/> value to an <see cref="object"/> value.
        /// </summary>
        /// <param name="value">The <see cref="IdentifierSelectionMode"/> value to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>A resulting <see cref="object"/> value.</returns>
        public object Convert(object value, 
            Type targetType, 
            object parameter, 
            CultureInfo culture)
        {
            // Both result types must fit the target, even though only one is returned, so an
            // unsuitable pair fails in both modes alike.
            var singleType = SingleValue?.GetType();
            var multipleType = MultipleValue?.GetType();
            if (!(value is IdentifierSelectionMode) ||
                targetType == null ||
                (singleType != null && !targetType.IsAssignableFrom(singleType)) ||
                (multipleType != null && !targetType.IsAssignableFrom(multipleType)))
            {
                return DependencyProperty.UnsetValue;
            }

            // Any mode other than Single, including an undefined enum value, maps to
            // MultipleValue.
            if ((IdentifierSelectionMode)value == IdentifierSelectionMode.Single)
            {
                return SingleValue;
            }

            return MultipleValue;
        }

        /// <summary>
        ///     Converts an <see cref="object"/> value to an <see cref="IdentifierSelectionMode"/> value.
        /// </summary>
        /// <param name="value">The <see cref="object"/> value to convert.</param>
        /// <param name="targetType">The <see cref="Type"/> of data to convert into.</param>
        /// <param name="parameter">An optional parameter to be used in the converter.</param>
        /// <param name="culture">The culture used by the converter.</param>
        /// <returns>A resulting <see cref="IdentifierSelectionMode"/> value.</returns>
        public object ConvertBack(object value, 
            Type targetType, 
            object parameter, 
            CultureInfo culture)
        {
            // A value matching neither configured result is rejected, so a null CheckBox state
            // gives UnsetValue and leaves the source unchanged.
            if ((!Equals(SingleValue, value) && !Equals(MultipleValue, value)) || 
                targetType == null ||
                !targetType.IsAssignableFrom(typeof(IdentifierSelectionMode)))
            {
                return DependencyProperty.UnsetValue;
            }

            // If SingleValue and MultipleValue are equal, Single wins.
            if (Equals(SingleValue, value))
            {
                return IdentifierSelectionMode.Single;
            }

            return IdentifierSelectionMode.Multiple;
        }
        
        #endregion
    }
}
