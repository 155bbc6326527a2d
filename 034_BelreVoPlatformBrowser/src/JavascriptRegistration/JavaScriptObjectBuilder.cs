/*
 * Converts .NET values into forms the browser bridge accepts. A value is first serialized to a
 * Json.NET token, and the token is then walked recursively. Objects become script objects, arrays
 * become object arrays, and scalars become bool, int, double, string or null. FromObject applies
 * the shared resolver's camel-casing and converters, while FromObjectWithNoSpecialCasing uses
 * Json.NET defaults.
 */
using System.Collections.Generic;
using BelreVo.Interop.Browser;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public static class JavaScriptObjectBuilder
   {
      public static object FromObject(object objectToConvert)
      {
         return FromJToken(ObjectToJToken(objectToConvert));
      }

      /// <summary>
      /// Skips ConverterContractResolver, so property names keep their .NET casing and Color,
      /// TimeZoneInfo, DateTime and enum values get Json.NET's default forms.
      /// </summary>
      public static object FromObjectWithNoSpecialCasing(object objectToConvert)
      {
         return FromJToken(JToken.FromObject(objectToConvert));
      }

      public static object[] FromArray(object[] array)
      {
         var result = new List<object>();
         // Each element goes through FromObject, so items get camel-casing and the converters too.
         // A null array throws when enumerated.
         foreach (var item in array)
         {
            result.Add(FromObject(item));
         }

         return result.ToArray();
      }

      private static JToken ObjectToJToken(object objectToConvert)
      {
        if (objectToConvert == null)
        {
            // Null becomes a JSON null token, which FromJToken turns back into null.
            return new JValue((object)null);
        }
         // A new serializer is built on every call. DateTime values come out as ISO strings
         // through IsoDateTimeConverter and therefore reach FromJToken as String tokens.
         return JToken.FromObject(objectToConvert, JsonSerializer.Create(new JsonSerializerSettings
         {
            ContractResolver = new ConverterContractResolver()
         }));
      }

      private static object FromJToken(JToken jtoken)
      {
         switch (jtoken.Type)
         {
            case JTokenType.Boolean:
            {
               return jtoken.ToObject<bool>();
            }
            case JTokenType.Float:
            {
               return jtoken.ToObject<double>();
            }
            case JTokenType.Integer:
            {
               // Integers beyond int range become doubles.
               var value = jtoken.ToObject<double>();
               // Example: 42 is returned as the int 42, while 3000000000 exceeds int.MaxValue and
               // stays a double.
               return value >= int.MinValue && value <= int.MaxValue ? (object)(int)value : value;
            }
            case JTokenType.Object:
            {
               return FromJObject(jtoken as JObject);
            }
            case JTokenType.Property:
            {
               // A property token is unwrapped to its value.
               return FromJToken((jtoken as JProperty).Value);
            }
            case JTokenType.Null:
            {
               return null;
            }
            case JTokenType.Date:
            // Dates, Uris and TimeSpans arrive as strings, in whatever text form Json.NET gives them.
            case JTokenType.Uri:
            case JTokenType.TimeSpan:
            case JTokenType.String:
            {
               return jtoken.ToObject<string>();
            }
            case JTokenType.Array:
            {
               return FromJArray(jtoken as JArray);
            }
            default:
               // Remaining token kinds, such as Bytes, Guid, Raw, Comment or Undefined, are logged
               // and become null.
               Log.Info("Could not convert jtoken type to object");
   			   return null;
         }
      }

      public static object FromJObject(JObject jtoken)
      {
         IJavaScriptObject jsobj = new JavaScriptObjectClass();
         foreach (KeyValuePair<string, JToken> item in jtoken)
         {
            object temp = FromJToken(item.Value);
            // Keys are copied unchanged, and nested objects and arrays recurse through FromJToken.
            // SetValue takes the value by ref, so it needs the local variable.
            jsobj.SetValue(item.Key, ref temp);
         }

         return jsobj;
      }

      /// <summary>
      /// Element order is kept, and nested arrays become nested object arrays.
      /// </summary>
      public static object[] FromJArray(JArray array)
      {
         var convertedArray = new List<object>();
         foreach (var item in array)
         {
            convertedArray.Add(FromJToken(item));
         }

         return convertedArray.ToArray();
      }
   }
}
