/*
 * Computes a width for a list laid out in at most MaxRows rows. The item count sets the number of
 * columns, which is never less than MinCols, and that column count is multiplied by a per-item box
 * width passed as the converter parameter.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Data;

namespace BelreVo.Platform.WelleDor.Formatter.Converters
{
    internal class CountToWidthConverter : IValueConverter
    {
        public CountToWidthConverter()
        {
            MaxRows = 2;
            MinCols = 5;
        }

        public int MaxRows { get; set; }
        public int MinCols { get; set; }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (targetType != typeof(double)) throw new System.ArgumentException("targetType");
            if (!(value is System.Collections.IEnumerable)) throw new ArgumentException("value");
            double boxwidth = 0.0;
            if (!(parameter is string) || !Double.TryParse(parameter as string, out boxwidth)) throw new ArgumentException("parameter");

            int count = (value as System.Collections.IEnumerable).OfType<object>().Count();
            // With the defaults, 16 items give ceil(16/2) = 8 columns, so a parameter of "20"
            // yields 160. Three items give ceil(1.5) = 2 columns, which is raised to 5 and yields
            // 100.
            return Math.Max(MinCols, Math.Ceiling((double)count / (double)MaxRows)) * boxwidth;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return DependencyProperty.UnsetValue;
        }
    }
}
