using System;
using NodaTime.TimeZones;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public static class TimeZoneInfoExtensions
   {
      public static string GetOlsonDatabaseEntry(this TimeZoneInfo timeZoneInfo)
      {
         // The served NodaTime maps a Windows zone id through its primary mapping.
         TzdbDateTimeZoneSource.Default.WindowsMapping.PrimaryMapping.TryGetValue(timeZoneInfo.Id, out var olsontzMapping);
         // Normalizes an empty mapping to null so the page sees one "no mapping" value.
         return string.IsNullOrEmpty(olsontzMapping) ? null : olsontzMapping;
      }
   }
}
