namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    using System;
    using System.Windows;
    using System.Windows.Data;

    /// <summary>
    /// Bool to visibility converter
    /// </summary>
    public class BoolToVisibilityConverter : IValueConverter
    {
        /// <summary>
        /// Flag showing whether the convert function should return Visible on false or Visible on true
        /// </summary>
        private bool _visibleOnFalse;

        /// <summary>
        /// Gets or sets _visibleOnFalse
        /// </summary>
        public object IsVisibleOnFalse
        {
            get
            {
                return _visibleOnFalse;
            }

            set
            {
                // Accepts a bool or a bool string so XAML can set "True" as text; an unparsable
                // string keeps the previous flag.
                if (value is bool)
                {
                    _visibleOnFalse = (bool)value;
                }
                else if (value is string)
                {
                    var val = (string)value;
                    var isFalse = _visibleOnFalse;
                    if (bool.TryParse(val, out isFalse))
                    {
                        _visibleOnFalse = isFalse;
                    }
                }
            }
        }

        /// <summary>
        /// Use this to change the return value of the VisibleOnFalse convert
        /// This parameter defaults to Collapsed
        /// </summary>
        public Visibility NonVisibleReturnValue
        {
            get
            {
                return _nonVisibleRetVal;
            }

            set
            {
                _nonVisibleRetVal = value;
            }
        }

        /// <summary>
        /// Convert Method
        /// </summary>
        /// <param name="value">Input boolean to convert</param>
        /// <param name="targetType">unused</param>
        /// <param name="parameter">unused</param>
        /// <param name="culture">unused</param>
        /// <returns>Visibility (Visible or NonVisibleReturnValue)</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The direct cast throws on null or on a value that is not a bool.
            bool result = (bool)value;
            if (_visibleOnFalse)
            {
                result = !result;
            }

            // Only the hidden state can be configured; the shown state is always Visible.
            return result ? Visibility.Visible : _nonVisibleRetVal;
        }

        /// <summary>
        /// Convert back Method
        /// </summary>
        /// <param name="value">unused</param>
        /// <param name="targetType">unused</param>
        /// <param name="parameter">unused</param>
        /// <param name="culture">unused</param>
        /// <returns>unused</returns>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // One-way only; the source is never updated.
            return System.Windows.DependencyProperty.UnsetValue;
        }

        private Visibility _nonVisibleRetVal = Visibility.Collapsed;
    }
}
