/*
 * Reports whether a bound string or sequence is null or empty, returning TrueResult or
 * FalseResult, which default to true and false. Strings are checked before IEnumerable because a
 * string is also a sequence of characters. Values of other types leave the binding unset, and
 * converting back always leaves it unset.
 */
using System;
using System.Collections;
using System.Linq;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    [ValueConversion(typeof(string), typeof(Object))]
    [ValueConversion(typeof(IEnumerable), typeof(Object))]
    public class IsNullOrEmptyConverter : IValueConverter
    {
        public IsNullOrEmptyConverter()
        {
            TrueResult = true;
            FalseResult = false;
        }

        public object TrueResult { get; set; }
        public object FalseResult { get; set; }
        public object Convert(Object value, Type targetType, Object parameter,
            System.Globalization.CultureInfo culture)
        {
            if (value == null)
            {
                return TrueResult;
            }

            var s = value as string;
            if (s != null)
            {
                return string.IsNullOrEmpty(s) ? TrueResult : FalseResult;
            }

            var ie = value as IEnumerable;
            if (ie != null)
            {
                // Any stops at the first element, so at most one item is enumerated. An empty list
                // yields TrueResult.
                return ie.Cast<object>().Any() ? FalseResult : TrueResult;
            }

            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(Object value, Type targetType, Object parameter,
            System.Globalization.CultureInfo culture)
        {
            return DependencyProperty.UnsetValue;
        }
    }
}
