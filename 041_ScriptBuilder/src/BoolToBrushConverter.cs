/*
 * Maps a boolean to a brush for a WPF binding: true always gives white, and false gives dark red,
 * or orange-red when the converter parameter is "Progress Text".
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ScriptBuilder
{
    public class BoolToBrushConverter : IValueConverter
    {
        Brush _redBrush = (Brush)new BrushConverter().ConvertFromString("#CC0000");
        Brush _orangeRedBrush = Brushes.OrangeRed;
        Brush _whiteBrush = Brushes.White;

        public object Convert(object value, Type targetType,
           object parameter, CultureInfo culture)
        {
            // The value is unboxed directly, so the binding source must supply a bool.
            if (parameter as string == "Progress Text")
            {
                if (!(bool)value) return _orangeRedBrush;
                else
                    return _whiteBrush;
            }
            if (!(bool)value) return _redBrush;
            else return _whiteBrush;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // UnsetValue tells WPF there is no reverse conversion, so nothing is written back to
            // the source.
            return DependencyProperty.UnsetValue;
        }
    }
}
