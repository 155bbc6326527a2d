/*
 * Multi-value converter that passes a JSON string and a comma-separated list of requested types to
 * ParseJSONData. It returns the resulting items behind a blank entry, and its ConvertBack returns
 * null.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    using System;
    using System.Windows.Data;
    using System.Windows;
    using System.Collections.Generic;
    using System.Globalization;

    [ValueConversion(typeof(string), typeof(List<TypeaheadDataSetItem>))]
    internal class JsonDeserializationConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            string JSON = values[0] as string;
            string parameters = values[1] as string;

            // Both bound values must be strings; otherwise the binding receives UnsetValue and no
            // parsing happens.
            if (JSON == null || parameters == null)
            {
                return DependencyProperty.UnsetValue;
            }

            if (string.IsNullOrEmpty(JSON) || JSON == "{\n")
            {
                return DependencyProperty.UnsetValue;
            }

            List<TypeaheadDataSetItem> typeaheadViewModels = parser.Parse(JSON, parameters);
            // Index 0 always holds a blank "Hidden" item, so real results start at index 1, even
            // when Parse returns an empty list after a failure.
            typeaheadViewModels.Insert(0, new BlankItem { Category = "Hidden" });

            return typeaheadViewModels;
        }

        public object[] ConvertBack(object values, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            return null;
        }

        private ParseJSONData parser = new ParseJSONData();
    }
}
