/*
 * Base for converters that turn a DateTime into text. The format comes from a string converter
 * parameter or, failing that, from the subclass's DefaultFormat. Non-DateTime values leave the
 * binding unset, and a value equal to NA.Val is shown as two dashes.
 */
using System;
using System.Windows;

using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    public abstract class DateTimeConverter : BaseConverter
    {
        protected bool TryFormatParams(object value, object parameter,
            out DateTime dateValue, out string formatString)
        {
            dateValue = DateTime.MinValue;
            formatString = string.Empty;

            if (!(value is DateTime))
            {
                return false;
            }

            dateValue = (DateTime)value;
            // A non-string parameter, including null, falls back to DefaultFormat.
            formatString = parameter as string ?? DefaultFormat;
            return true;
        }

        protected abstract string DefaultFormat { get; }

        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            DateTime dt; string formatString;
            if (!TryFormatParams(value, parameter, out dt, out formatString))
            {
                return DependencyProperty.UnsetValue;
            }

            return dt == NA.Val ? "--" : dt.ToString(formatString);
        }
    }
}
