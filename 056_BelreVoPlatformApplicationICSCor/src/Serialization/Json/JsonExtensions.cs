using BelreVo.Utilities.Atlas;
using Newtonsoft.Json.Linq;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.Serialization.Json
{
   /// <summary>
   /// Extension methods for Newtonsoft.Json API
   /// </summary>
   public static class JsonExtensions
   {
      /// <summary>
      /// Attempts to parse a string as a JSON object.
      /// </summary>
      /// <param name="json">JSON to parse.</param>
      /// <param name="jobject">Newtonsoft.Json.Linq.JObject object created from the parsed JSON string.</param>
      /// <returns>True if parsing is successful, false otherwise.</returns>
      /// <remarks>Exceptions that occur while parsing are eaten and not logged.</remarks>
      public static bool TryParse(this string json, out JObject jobject)
      {
          Contract.Requires(null != json);
          jobject = null;
          // Any parse error, including JSON that is valid but not an object such as an array,
          // yields false with jobject null.
          try
          {
              jobject = JObject.Parse(json);
          }
          catch
          {
              return false;
          }
          return true;
      }
   }
}
