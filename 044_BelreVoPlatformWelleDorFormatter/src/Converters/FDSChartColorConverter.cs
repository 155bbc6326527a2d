/*
 * Translates between packed integer chart colors and WPF colors or brushes in both directions.
 * Convert unpacks an int into a Color or a frozen SolidColorBrush, or wraps a Color in a brush.
 * ConvertBack packs a brush or Color back into an int. Both return DependencyProperty.UnsetValue
 * for any other input or target type.
 */
using BelreVo.Interop.ZendeNia;
using System;
using System.Windows.Data;
using colwpf = System.Windows.Media;

namespace BelreVo.Platform.WelleDor.Formatter.Converters
{
    /// <summary>
    /// Converts a FDSChart color (BGR int input) to other colors, or vice versa.
    /// </summary>
    public class FDSChartColorConverter : IValueConverter
    {
        public FDSChartColorConverter()
            : base()
        {
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is int)
            {
                int intVal = (int)value;
                // byte order for FDS Chart Color Ints: BGR
                byte b = (byte)(intVal & 0xFF);
                byte g = (byte)((intVal & 0xFF00) >> 8);
                byte r = (byte)((intVal & 0xFF0000) >> 16);

                // The low byte is passed as the red argument and the third byte as blue, which
                // mirrors ConvertBack. So 0x0000FF becomes red 255 and packs back to 255. Bits
                // above the third byte are ignored, and the resulting alpha is always 255.
                colwpf.Color bgcolor = System.Windows.Media.Color.FromRgb(b, g, r);
                // A target of Brush or object also takes this branch, because either type is
                // assignable from SolidColorBrush.
                if (targetType.IsAssignableFrom(typeof(colwpf.SolidColorBrush)))
                {
                    colwpf.SolidColorBrush brush = new colwpf.SolidColorBrush(bgcolor);
                    // Freezing makes the brush unmodifiable and usable from threads other than the
                    // one that created it.
                    brush.Freeze();
                    return brush;
                }
                else if (targetType == typeof(System.Windows.Media.Color))
                {
                    return bgcolor;
                }
            }
            else if ((value is colwpf.Color) && targetType.IsAssignableFrom(typeof(colwpf.SolidColorBrush)))
            {
                colwpf.SolidColorBrush brush = new colwpf.SolidColorBrush((colwpf.Color)value);
                brush.Freeze();
                return brush;
            }
            return System.Windows.DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            System.Windows.Media.Color? color = null;
            if (value is System.Windows.Media.SolidColorBrush)
            {
                color = ((System.Windows.Media.SolidColorBrush)value).Color;
            }
            else if (value is System.Windows.Media.Color)
            {
                color = (System.Windows.Media.Color)value;
            }
            if (color != null)
            {
                // Red fills the low byte and blue the third byte, and alpha is dropped, so the
                // result stays within 0 to 0xFFFFFF.
                return color.Value.R + (color.Value.G << 8) + (color.Value.B << 16);
            }

            return System.Windows.DependencyProperty.UnsetValue;
        }
    }
}
