/*
 * Chooses a button style by comparing a bound data type code with the converter parameter. An
 * ordinal, case-sensitive match returns HighlightedStyle, and anything else returns NormalStyle;
 * conversion works in one direction only.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;
using Atlas = BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.OutlookMain
{
    public class TypeToButtonStyleConverter : IValueConverter
    {
        public Style NormalStyle { get; set; }
        public Style HighlightedStyle { get; set; }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string dataTypeCode = (string)value;
            string highlightMe = (string)parameter;

            // Null and empty both become empty, so a missing value matches a missing parameter;
            // value "EMAIL" with parameter "EMAIL" is highlighted, while "email" is not.
            if (string.IsNullOrEmpty(dataTypeCode))
                dataTypeCode = "";
            if (string.IsNullOrEmpty(highlightMe))
                highlightMe = "";

            if (string.CompareOrdinal(dataTypeCode, highlightMe) == 0)
                return HighlightedStyle;
            else
                return NormalStyle;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
