using System;
using NodaTime.TimeZones;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public static class TimeZoneInfoExtensions
   {
      public static string GetOlsonDatabaseEntry(this TimeZoneInfo timeZoneInfo)
      {
         var olsontzMapping = TzdbDateTimeZoneSource.Default.MapTimeZoneId(timeZoneInfo);
         // Normalizes an empty mapping to null so the page sees one "no mapping" value.
         return string.IsNullOrEmpty(olsontzMapping) ? null : olsontzMapping;
      }
   }
}
