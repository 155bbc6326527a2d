using Newtonsoft.Json.Serialization;
using System;
using Newtonsoft.Json;
using NodaTime.TimeZones;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   /// <summary>
   /// Write-only: the time zone goes out with camel-cased fields plus a sign-flipped offset and an
   /// Olson id.
   /// </summary>
   public class TimeZoneInfoConverter : JsonConverter
   {
      public override void WriteJson(JsonWriter writer, Object value, JsonSerializer serializer)
      {
         var dto = AddCustomPropertiesToTimeZone((TimeZoneInfo)value);
         dto.WriteTo(writer);
      }

      public override object ReadJson(JsonReader reader, Type objectType, Object existingValue, JsonSerializer serializer)
      {
         return null;
      }

      private static JToken AddCustomPropertiesToTimeZone(TimeZoneInfo timeZoneInfo)
      {
         var justTimeZoneInfo = ConvertTimeZoneInfoToJToken(timeZoneInfo);
         // Offset in minutes with the sign flipped to match script getTimezoneOffset: UTC+5:30
         // gives -330.
         var baseUtcOffset = new JValue(timeZoneInfo.BaseUtcOffset.TotalMinutes * -1);
         justTimeZoneInfo["baseUtcOffset"] = baseUtcOffset;
         // Null when NodaTime has no mapping for this Windows zone.
         justTimeZoneInfo["olsonEntry"] = timeZoneInfo.GetOlsonDatabaseEntry();
         return justTimeZoneInfo;
      }

      private static JToken ConvertTimeZoneInfoToJToken(TimeZoneInfo timeZone)
      {
         //Rather than having to use JProperty attributes to define the conversion for all the fields in Timezone info
         //we simply change the contact resolver to camel case. I'm putting the "IgnoreSerializableInterface=true" here because
         //without it it will attempt to reconnect hooks into non-existent serialization mechanisms
         var resolver = new CamelCasePropertyNamesContractResolver {IgnoreSerializableInterface = true};

         // A plain resolver, not ConverterContractResolver, because that would send TimeZoneInfo
         // back to this converter.
         return JToken.FromObject(timeZone, JsonSerializer.Create(new JsonSerializerSettings
         {
            ContractResolver = resolver
         }));
      }

      public override bool CanRead
      {
         get { return false; }
      }

      public override bool CanConvert(Type objectType)
      {
         return objectType == typeof(TimeZoneInfo);
      }
   }
}
