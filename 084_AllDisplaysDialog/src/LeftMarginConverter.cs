/*
 * Turns a row's depth and category flag into a left indent for the grid, at 20 units per level
 * below depth one.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace AllDisplaysDialog
{
    public class LeftMarginConverter : IMultiValueConverter
    {
        private const int LeftMarginUnitSize = 20;
        private const int ComponentNameLeftMargin = 10;

        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            int depth = (values[0] as int?) ?? 0;
            bool isCategory = (values[1] as bool?) ?? false;

            // For example, a category at depth 3 gets 40, and a component at depth 3 gets 50,
            // because the extra 10 shifts names past category rows.
            if (isCategory)
                return new Thickness(LeftMarginUnitSize * (depth - 1), 0, 0, 0);
            else
                return new Thickness(LeftMarginUnitSize * (depth - 1) + ComponentNameLeftMargin, 0, 0, 0);
        }

        public object[] ConvertBack(object value, Type[] targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
