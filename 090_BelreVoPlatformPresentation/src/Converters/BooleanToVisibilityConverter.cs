/*
 * Maps a bool to Visibility, with the converter parameter naming how false is shown ("Hidden" by
 * default, or "Collapsed") and InvertResult flipping the input first.
 */
using System;
using System.Globalization;
using System.Windows;

namespace BelreVo.Platform.Presentation.Converters
{
    /// <summary>
    /// Converts from bool to Visibility and vice versa.
    /// </summary>
    public class BooleanToVisibilityConverter : InvertingValueConverter
    {
        public override object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value fails this check too, so null throws here rather than reaching the null
            // branch of the inversion below.
            if (!(value is bool?))
            {
                throw new InvalidOperationException("converter value must be a bool");
            }

            var bValue = (bool?)value;
            var parameterString = parameter as string;
            if (parameterString == null)
            {
                parameterString = "Hidden";
            }

            if (InvertResult)
            {
                bValue = !bValue.HasValue ? null : !bValue.GetValueOrDefault();
            }

            switch (parameterString)
            {
                case "Hidden":
                    return bValue.Value ? Visibility.Visible : Visibility.Hidden;
                case "Collapsed":
                    return bValue.Value ? Visibility.Visible : Visibility.Collapsed;
                // Any other parameter string gives Visible whatever the value, e.g. parameter
                // "Foo" with false still yields Visible.
                default:
                    return Visibility.Visible;
            }
        }

        public override object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
