using System;
using System.Globalization;
using System.Windows.Data;

namespace BelreVo.Platform.Presentation.Typeahead
{
    /// <summary>
    /// Shows a typeahead item as its string representation; anything else as its own text.
    /// </summary>
    public class DefaultDataSetItemToStringConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (value as TypeaheadDataSetItem)?.StringRepresentation ?? value?.ToString();
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
