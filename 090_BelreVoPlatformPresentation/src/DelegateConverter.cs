/*
 * Turns plain delegates into WPF value converters for bindings. The static factory picks the
 * generic type: a one-argument function, optionally with a reverse function, or a two-argument
 * function. The one-input converter checks the value and target types before calling its delegate.
 * It reports any mismatch or thrown exception as DependencyProperty.UnsetValue, which makes the
 * binding fall back instead of failing.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;


namespace BelreVo.Platform.Presentation
{
    internal static class DelegateConverter
    {
        internal static DelegateConverter<I, O> Create<I, O>(Func<I, O> forward)
        {
            // With no backward delegate the converter is one-way, and ConvertBack always yields
            // UnsetValue.
            return new DelegateConverter<I, O>(forward, null);
        }

        internal static DelegateConverter<I, O> Create<I, O>(Func<I, O> forward, Func<O, I> backward)
        {
            return new DelegateConverter<I, O>(forward, backward);
        }

        internal static DelegateConverter<I0, I1, O> Create<I0, I1, O>(Func<I0, I1, O> forward)
        {
            return new DelegateConverter<I0, I1, O>(forward);
        }
    }

    internal class DelegateConverter<I, O> : IValueConverter
    {
        private readonly Func<I, O> _ForwardConverter;
        private readonly Func<O, I> _BackwardConverter;

        internal DelegateConverter(Func<I, O> forward, Func<O, I> backward)
        {
            if (forward == null)
            {
                throw new ArgumentNullException(nameof(forward));
            }

            _ForwardConverter = forward;
            _BackwardConverter = backward;
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value fails the is-I test even for reference types, so null is never passed
            // to the delegate. The target check also accepts base types: for O = Visibility, a
            // targetType of object passes because object is assignable from Visibility.
            if (!(value is I) ||
                targetType == null ||
                !targetType.IsAssignableFrom(typeof(O)))
            {
                return DependencyProperty.UnsetValue;
            }

            try
            {
                return _ForwardConverter((I)value);
            }
            catch
            {
                // we are only converting values, so exceptions are OK, don't log them
                return DependencyProperty.UnsetValue;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (!(value is O) ||
                targetType == null ||
                !targetType.IsAssignableFrom(typeof(I)) ||
                _BackwardConverter == null)
            {
                return DependencyProperty.UnsetValue;
            }

            try
            {
                return _BackwardConverter((O)value);
            }
            catch
            {
                // we are only converting values, so exceptions are OK, don't log them
                return DependencyProperty.UnsetValue;
            }
        }
    }
}
