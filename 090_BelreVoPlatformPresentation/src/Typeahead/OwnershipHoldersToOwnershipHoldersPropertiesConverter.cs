/*
 * One-way converter that turns an OwnershipHoldersDataSet into a pair of strings by splitting its
 * TextDescription at tabs; ConvertBack throws.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace BelreVo.Platform.Presentation.Typeahead
{
    [ValueConversion(typeof(OwnershipHoldersDataSet), typeof(string))]
    internal class OwnershipHoldersToOwnershipHoldersPropertiesConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var dataSetItem = value as OwnershipHoldersDataSet;
            if (dataSetItem != null)
            {
                var ownershipHoldersProperties = dataSetItem.TextDescription.Split('\t');
                // Exactly two tab-separated parts are required: "H1\tFund" gives ("H1", "Fund").
                // Anything else, such as "H1", "a\tb\tc", null or another type, ends in ("", "").
                if (ownershipHoldersProperties.Length == 2)
                {
                    return new Pair<string, string>(ownershipHoldersProperties[0], ownershipHoldersProperties[1]);
                }
            }

            return new Pair<string, string>("", "");
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
