using System;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.Presentation.Converters
{
    /// <summary>
    /// Represents a converter that converts a <see cref="bool"/> between a <c>false</c> and <c>true</c> values.
    /// </summary>
    public abstract class InvertingValueConverter : DependencyObject, IValueConverter
    {
        /// <summary>
        /// When overriden in a derived class the <see cref="InvertResult"/> value will be honored to return the reverse
        /// of the calculated value.
        /// </summary>
        /// <param name="value">The value produced by the binding source.</param>
        /// <param name="targetType">The type of the binding target property.</param>
        /// <param name="parameter">The converter parameter to use.</param>
        /// <param name="culture">The culture to use in the converter.</param>
        /// <returns>A converted value. If the method returns null, the valid null value is used.</returns>
        public abstract object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture);

        /// <summary>
        /// When overriden in a derived class the <see cref="InvertResult"/> value will be honored to return the reverse
        /// of the calculated value.
        /// </summary>
        /// <param name="value">The value that is produced by the binding target.</param>
        /// <param name="targetType">The type of the target.</param>
        /// <param name="parameter">The converter parameter to use.</param>
        /// <param name="culture">The culture to use in the converter.</param>
        /// <returns>A converted value. If the method returns null, the valid null value is used.</returns>
        public abstract object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture);

        /// <summary>
        /// A dependency property so InvertResult can be set or bound on a converter declared as a
        /// XAML resource.
        /// </summary>
        public static readonly DependencyProperty InvertResultProperty = DependencyProperty.Register("InvertResult", typeof(bool), typeof(InvertingValueConverter),
            new FrameworkPropertyMetadata(false, OnInvertResultChanged));

        /// <summary>
        /// Boxed accessor to the underlying CLR property for the <see cref="InvertResult"/> dependency property.
        /// </summary>
        public bool InvertResult
        {
            get { return (bool)GetValue(InvertResultProperty); }
            set { SetValue(InvertResultProperty, value); }
        }

        /// <summary>
        /// Invoked when the <see cref="InvertResult"/> property has been changed.
        /// </summary>
        /// <param name="d">The <see cref="DependencyObject"/> that contains the property.</param>
        /// <param name="e">The state for the changed item.</param>
        private static void OnInvertResultChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Computes the old and new values but uses neither; changing InvertResult only affects
            // later conversions.
            var converter = (InvertingValueConverter) d;
            var oldValue = (bool)e.OldValue;
            var newValue = converter.InvertResult;
        }
    }
}
