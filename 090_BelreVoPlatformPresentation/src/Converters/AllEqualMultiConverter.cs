using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.Presentation.Converters
{
    /// <summary>
    /// Converter for Multibindings. returns a value if all the bind value equals each other
    /// </summary>
    internal class AllEqualMultiConverter : IMultiValueConverter
    {
        /// <summary>
        /// Created lazily so EqualResult and NotEqualResult can be set in XAML before or without a
        /// custom EqualityConverter.
        /// </summary>
        private EqualityConverter _eqConverter;

        /// <summary>
        /// Gets/Sets The result when all the values are equal
        /// </summary>
        public object EqualResult
        {
            get
            {
                return EqualityConverter.EqualResult;
            }
            set
            {
                EqualityConverter.EqualResult = value;
            }
        }

        /// <summary>
        /// Gets/Sets The result when all the values are not equal
        /// </summary>
        public object NotEqualResult
        {
            get
            {
                return EqualityConverter.NotEqualResult;
            }
            set
            {
                EqualityConverter.NotEqualResult = value;
            }
        }

        /// <summary>
        /// Gets/Sets the equality converter.
        /// </summary>
        public EqualityConverter EqualityConverter
        {
            get
            {
                return _eqConverter ?? (_eqConverter = new EqualityConverter());
            }
            set
            {
                _eqConverter = value;
            }
        }

        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            for (var i = 0; i < values.Length; i++)
            {
                // Starting at i also compares each value with itself; an empty array returns
                // EqualResult.
                for (var j = i; j < values.Length; j++)
                {
                    // Reference comparison against NotEqualResult: unset value results or boxed
                    // values that are equal but distinct instances do not count as not equal.
                    if (EqualityConverter.Convert(values[i], targetType, values[j], culture) == NotEqualResult)
                    {
                        return NotEqualResult;
                    }
                }
            }

            return EqualResult;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            // One UnsetValue per target so no source is written back.
            return Enumerable.Repeat<object>(DependencyProperty.UnsetValue, targetTypes.Count()).ToArray();
        }
    }
}
