/*
 * Maps an integer to one of two dark solid brushes, so odd and even values alternate.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    [ValueConversion(typeof(int), typeof(Brush))]
    public class AlternateColorConverter : BaseConverter
    {
        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is int && targetType != null && targetType.IsAssignableFrom(typeof(Brush)))
            {
                // For 3 this yields the 35,35,35 brush and for 4 the 50,50,50 one. A negative odd
                // number gives -1 here, so it takes the second brush.
                if ((int)value % 2 == 1)
                {
                    return new SolidColorBrush(Color.FromArgb(255, 35, 35, 35));
                }

                return new SolidColorBrush(Color.FromArgb(255, 50, 50, 50));
            }
            // Non-integer values, or targets that cannot hold a Brush, leave the binding unset.
            return DependencyProperty.UnsetValue;
        }
    }
}
