/*
 * WPF converters for the insert pane. NumericDecrementConverter shows a multi-bound number minus
 * an offset and adds the offset back on edit, keeping the last offset on the instance.
 * LocalDateFormatConverter shows date strings in regional form and stores them in US short-date
 * form, but only while a static switch is on.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class NumericDecrementConverter : SafeMultiValueConverter
    {
        private int offsetValue;
        private const int valueIndex = 0;
        private const int offsetIndex = 1;

        /// <summary>
        /// value[0] is the number and value[1] the offset, so 10 and 3 display "7". If either is
        /// not an integer, value[0] is returned unchanged; fewer than two values, or a null
        /// element, give an empty string.
        /// </summary>
        public override object ConvertImplementation(object[] value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value.Length > 1)
                {
                    int number = 0;
                    int offset = 0;
                    if (!int.TryParse(value[valueIndex].ToString(), out number) || !int.TryParse(value[offsetIndex].ToString(), out offset))
                    {
                        return value[valueIndex];
                    }

                    number -= offset;
                    offsetValue = offset;
                    return number.ToString();
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            return "";
        }

        /// <summary>
        /// Adds the offset saved by the last Convert on this instance, so editing "7" to "8" with
        /// offset 3 sends back "11"; non-integer text goes back as typed, and the offset source is
        /// never written.
        /// </summary>
        public override object[] ConvertBackImplementation(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            object[] values = new object[2];
            try
            {
                int number = 0;
                if (!int.TryParse(value.ToString(), out number))
                {
                    values[valueIndex] = value.ToString();
                    values[offsetIndex] = Binding.DoNothing;
                }
                else
                {
                    values[valueIndex] = (number + offsetValue).ToString();
                    values[offsetIndex] = Binding.DoNothing;
                }
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            return values;
        }
    }

    public class LocalDateFormatConverter : SafeValueConverter
    {
        /// <summary>
        /// Static, so one setting governs every instance of this converter.
        /// </summary>
        public static bool IsLocalDateFormatShown;

        public override object ConvertImplementation(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (!IsLocalDateFormatShown)
                {
                    return value;
                }

                // A non-string value fails the cast and yields an empty string.
                return RegionalSettings.FormatRegionalDate((string)value);
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            return "";
        }

        public override object ConvertBackImplementation(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (!IsLocalDateFormatShown)
                {
                    return value;
                }

                // Parsing uses the current culture, and the result is rewritten with the en-US
                // (LCID 1033) short date pattern; text that does not parse goes back unchanged.
                string dateText = (string)value;
                DateTime date;
                if (DateTime.TryParse(dateText, out date))
                {
                    // store the date in the US short date format
                    dateText = date.ToString(new CultureInfo(1033).DateTimeFormat.ShortDatePattern, new CultureInfo(1033));
                }

                return dateText;
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }

            return "";
        }
    }
}
