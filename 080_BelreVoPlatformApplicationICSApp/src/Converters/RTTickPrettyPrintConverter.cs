/*
 * Renders a SerializableRTMessage as indented JSON text using Json.NET. Null, values of other
 * types, and any target other than string leave the binding unset.
 */
using System;
using System.Windows;
using System.Windows.Data;

using Newtonsoft.Json;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    [ValueConversion(typeof(SerializableRTMessage), typeof(string))]
    internal class RTTickPrettyPrintConverter : BaseConverter
    {
        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var tick = value as SerializableRTMessage;
            // The target must be exactly string, so an object target is rejected even though it
            // could hold a string.
            if (tick == null || targetType != typeof(string))
            {
                return DependencyProperty.UnsetValue;
            }

            return JsonConvert.SerializeObject(tick, Formatting.Indented);
        }
    }
}
