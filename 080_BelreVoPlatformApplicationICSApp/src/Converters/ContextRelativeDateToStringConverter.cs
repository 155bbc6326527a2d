/*
 * Converts between ContextRelativeDate values and display text in both directions. Convert formats
 * absolute dates that parse from their eight-digit FQL string using DateFormat, and otherwise
 * falls back to the date's own ToString. ConvertBack builds a new ContextRelativeDate from the
 * text, passing DateFormat as the short date pattern.
 */
using System;
using System.Windows;
using System.Windows.Data;

using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.General;

using System.Globalization;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    [ValueConversion(typeof(ContextRelativeDate), typeof(string))]
    public class ContextRelativeDateToStringConverter : IValueConverter, IDateConverter
    {
        /// <summary>
        /// Both directions use this pattern, so text produced by Convert is read back with the same
        /// layout.
        /// </summary>
        private string _dateFormat = "yyyy/MM/dd";
        public string DateFormat { get { return _dateFormat; } set { _dateFormat = value; } }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var crdate = value as ContextRelativeDate;
            if (crdate != null && targetType.IsAssignableFrom(typeof(string)))
            {
                var date = DateTime.MinValue;
                // An eight-digit yyyyMMdd string parses and is re-rendered in DateFormat. Relative
                // dates, or strings that fail to parse, take the else branch.
                if (crdate.DateType == DateType.Absolute &&
                    DateTime.TryParseExact(crdate.GetFqlCompliantString(), "yyyyMMdd", null, DateTimeStyles.None, out date))
                {
                    return date.ToString(DateFormat);
                }
                else
                {
                    return crdate.ToString();
                }
            }
            return DependencyProperty.UnsetValue;
        }


        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var strDate = value as string;
            // The format info carries DateFormat to the ContextRelativeDate constructor as its
            // short date pattern.
            var dti = new DateTimeFormatInfo();
            dti.ShortDatePattern = DateFormat;
            if (strDate != null && targetType.IsAssignableFrom(typeof(ContextRelativeDate)))
            {
                return new ContextRelativeDate(strDate, dti, null);
            }
            return DependencyProperty.UnsetValue;
        }
    }
}
