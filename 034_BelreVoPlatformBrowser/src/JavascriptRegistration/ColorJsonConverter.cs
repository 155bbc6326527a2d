/*
 * Json.NET converter that writes a WPF Color as its HTML color string. It is write-only: CanRead
 * is false, and ReadJson just returns null.
 */
using System;
using System.Windows.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public class ColorJsonConverter : JsonConverter
   {
      public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
      {
         var fsValue = JToken.FromObject(((Color)value).GetFormattedColorString());
         fsValue.WriteTo(writer);
      }

      public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
      {
         return null;
      }

      public override bool CanRead
      {
         get { return false; }
      }

      public override bool CanConvert(Type objectType)
      {
         // Matches only the exact Color type.
         return objectType == typeof (Color);
      }

   }
}
