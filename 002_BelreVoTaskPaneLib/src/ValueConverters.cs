using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace BelreVo.TaskPane.Lib
{
    public class StringToColumnWidthConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            GridLengthConverter gridLengthConverter = new GridLengthConverter();
            // A null or non-string value falls to the zero-width branch the same as an empty
            // string, so the column collapses unless text is bound.
            string strValue = value as string;
            if (!string.IsNullOrEmpty(strValue))
            {
                // Any non-empty text gets a star length, so the column takes the remaining space.
                return (GridLength)gridLengthConverter.ConvertFromString("*");
            }
            else
            {
                // Convert an empty string into 0
                return (GridLength)gridLengthConverter.ConvertFrom(0);
            }
        }
        public override object ConvertBackImplementation(object value,
         Type targetType, object parameter,
          System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class ParentWidthConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value, Type targetType, object parameter,
                                                     System.Globalization.CultureInfo culture)
        {
            double result = (double)value - System.Convert.ToDouble(parameter);
            // Clamped at zero because a negative result is not a valid width. A 5-pixel parent
            // with a 12-pixel margin yields 0, not -7.
            return result < 0 ? 0 : result;
        }

        public override object ConvertBackImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Adds the margin back for two-way bindings; the clamp here only matters if the bound
            // value is already negative.
            double result = (double)value + System.Convert.ToDouble(parameter);
            return result < 0 ? 0 : result;
        }
    }

    /// <summary>
    /// Converts the the taskpane's grid color to a string for use in HTML colors: ex: #0066cc.
    /// </summary>
    public class ColorConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value,
                                                     Type targetType,
                                                     object parameter,
                                                     System.Globalization.CultureInfo culture)
        {
            // The cast requires the value to be boxed as an int; any other boxed type throws
            // before formatting.
            int color = (int)value;
            // Use the uppercase hexadecimal format specifier
            string result = color.ToString("X6");
            // Rearrange pairs as we go from BGR to RGB
            result = string.Format("#{0}{1}{2}", result.Substring(4, 2), result.Substring(2, 2), result.Substring(0, 2));
            return result;
        }
        public override object ConvertBackImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
    /// <summary>
    /// Returns the first value in a list of values.  If there are no elements, this will return null.
    /// </summary>
    public class TakeFirstConverter : SafeMultiValueConverter
    {
        public override object ConvertImplementation(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // An empty array yields null rather than throwing, leaving the binding to its
            // fallback.
            if (values.Length == 0) return null;
            return values[0];
        }

        public override object[] ConvertBackImplementation(object value,
                                                           Type[] targetTypes,
                                                           object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
    /// <summary>
    /// Performs a logical "and" on two visibility coersible values (either Visibility or the bool equivalent).
    /// Used to offset the default logical "or" is in XAML when at least one of the two options evaluates to
    /// true.  With this converter, both have to be visible in order for the entire expression to be true.
    /// </summary>
    public class LogicalAndVisibilityConverter : SafeMultiValueConverter
    {
        public override object ConvertImplementation(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Any count other than exactly two collapses the element, so adding a third binding to
            // the multi-binding hides it always.
            if (values.Length != 2)
                return Visibility.Collapsed;

            // Default if the check below fails
            Visibility macroLocValue = Visibility.Collapsed;
            Visibility hideMacroLocValue = Visibility.Collapsed;

            // A bool or any non-Visibility value stays at the Collapsed default, so only a real
            // Visibility.Visible in both slots shows the field.
            if (values[0] is Visibility)
            {
                macroLocValue = (Visibility)values[0];
            }
            if (values[1] is Visibility)
            {
                hideMacroLocValue = (Visibility)values[1];
            }
            // If both override the default Visibility.Visible, then show the field.
            if (macroLocValue == hideMacroLocValue && macroLocValue == Visibility.Visible)
                return Visibility.Visible;
            else
                return Visibility.Collapsed;
        }
        public override object[] ConvertBackImplementation(object value,
                                                           Type[] targetTypes,
                                                           object parameter,
                                                           System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// valueConverter for padding tabControl width to calculate explicit width
    /// </summary>
    public class TabControlWidthConverter : SafeMultiValueConverter
    {
        public override object ConvertImplementation(object[] values, Type targetType, object parameter,
                                                     System.Globalization.CultureInfo culture)
        {
            // When either width is not yet a double, the result is infinity, so layout sees no
            // width limit until both are available.
            if (values.Length == 2)
            {
                var actualWidth = values[0];
                if (actualWidth is double)
                {
                    var actualWidthAsDouble = (double)actualWidth;
                    object parentWidth = values[1];
                    if (parentWidth is double)
                    {
                        var parentWidthAsDouble = (double)parentWidth;
                        // Subtracts the second width plus a fixed 10-pixel pad and rounds down:
                        // 400 and 120 give 270. Results below zero become 0.
                        return Math.Floor(Math.Max(0, (actualWidthAsDouble - parentWidthAsDouble - 10)));
                    }
                }
            }
            return double.PositiveInfinity;
        }

        public override object[] ConvertBackImplementation(object value,
                                                           Type[] targetTypes,
                                                           object parameter, System.Globalization.CultureInfo culture)
        {
            // Unsupported
            TPLogger.Warn(new NotSupportedException("Back conversion is not supported because the back conversion (i.e., deducing the original values from the resulting width) is not possible."));
            // Returns an empty array instead of throwing, so a two-way binding logs a warning and
            // leaves the sources unchanged.
            return new object[] { };
        }
    }
    public class RegionalDataFormatConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value,
                                                     Type targetType,
                                                     object parameter,
                                                     System.Globalization.CultureInfo culture)
        {
            try
            {
                if (value == null)
                {
                    // Null becomes an empty string so ToString does not throw and formatting still
                    // runs.
                    value = "";
                }
                return RegionalSettings.FormatRegionalData(value.ToString(), RegionalSettingsOptions.None);
            }
            catch (Exception exception)
            {
                TPLogger.Error(exception);
            }
            // On failure the input is returned, though a null input comes back as the empty string
            // set above.
            return value; // if in doubt return the original value.
        }
        public override object ConvertBackImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }


    public class BooleanToSelectionModeConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value,
                                                     Type targetType,
                                                     object parameter,
                                                     System.Globalization.CultureInfo culture)
        {
            // A non-bool value passes through unchanged instead of mapping to a default mode; true
            // gives multi-select with modifier keys.
            if (value is bool)
            {
                return ((bool)value) ? SelectionMode.Extended : SelectionMode.Single;
            }
            return value;
        }
        public override object ConvertBackImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }

    }

    /// <summary>
    /// Uri component encodes strings that get bound to URI objects.  Should be used in XAML
    /// for filenames which will use the unicode (for our use case European) characters.
    /// </summary>
    public class ToUriConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value,
                                                     Type targetType,
                                                     object parameter,
                                                     System.Globalization.CultureInfo culture)
        {
            string strValue = value as string;
            if (strValue != null)
            {
                // EscapeDataString percent-encodes every character outside the unreserved set, so
                // path separators and spaces in a filename are encoded too.
                strValue = Uri.EscapeDataString(strValue);
            }
            return strValue; // if there was not a string on input let whatever default binding handle it.
        }
        public override object ConvertBackImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
    /// <summary>
    /// Converts any input string into lowercase
    /// </summary>
    public class StringToLowercaseConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value,
                                                     Type targetType,
                                                     object parameter,
                                                     System.Globalization.CultureInfo culture)
        {
            // A null value throws here, unlike the other converters, which guard against null.
            string strValue = value.ToString();
            if (!string.IsNullOrEmpty(strValue))
            {
                // ToLower uses the current culture, so the same text can lower-case differently
                // depending on the user's regional settings.
                strValue = strValue.ToLower();
            }
            return strValue;
        }
        public override object ConvertBackImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Converts an input string to a list of strings (List<string>) with 1 element. It does NOT split the input string value.
    /// </summary>
    public class StringToListNoSplitConverter : SafeValueConverter
    {
        public override object ConvertImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The input value can be a null object
            var actualValueAsString = value as string;
            var returnedList = new List<string>();
            // Null or a non-string value yields an empty list, never a list holding null.
            if (actualValueAsString != null)
            {
                returnedList.Add(actualValueAsString);
            }

            return returnedList;
        }

        public override object ConvertBackImplementation(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
