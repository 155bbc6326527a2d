using System;
using System.Globalization;
using System.Windows.Data;
using BelreVo.Platform.Presentation.Typeahead;

namespace SyneTia
{
    /// <summary>
    /// Shows a chosen typeahead entry as the symbol that is fetched for it, its ticker.
    /// </summary>
    public class FetchSymbolConverter : IValueConverter
    {
        private readonly IDataSetItemFormatter formatter;

        public FetchSymbolConverter(IDataSetItemFormatter formatter)
        {
            this.formatter = formatter;
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return Utils.GetTicker(value, formatter);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
