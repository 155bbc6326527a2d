using System;
using System.Windows;
using System.Windows.Data;

using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    // Allow for an easier to use converter constructor.  No more having to define a named converter class for one-off
    // converters needed in one spot.  _very_ useful for data template selectors.
    internal static class DelegateConverter
    {
        internal static DelegateConverter<I, O> Create<I, O>(Func<I, O> convert)
        {
            return new DelegateConverter<I, O>(convert);
        }
    }

    internal class DelegateConverter<I,O> : IValueConverter
    {
        private readonly Func<I,O> _Convert;

        internal DelegateConverter(Func<I,O> convert)
        {
            if (convert == null) throw new ArgumentNullException("convert");
            _Convert = convert;
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (!(value is I) || targetType == null)
            {
                return DependencyProperty.UnsetValue;
            }

            object o = _Convert((I)value);

            // The target type's default value, such as null, is returned as is, even though it
            // fails IsInstanceOfType.
            if (o == Reflection.GetDefaultValue(targetType) || targetType.IsInstanceOfType(o))
            {
                return o;
            }
            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return DependencyProperty.UnsetValue;
        }
    }
}
