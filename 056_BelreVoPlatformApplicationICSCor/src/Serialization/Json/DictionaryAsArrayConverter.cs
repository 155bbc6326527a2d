using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Core.Serialization.Json
{
   /// <summary>
   /// Json seralization behavior for Dictionary types. Provides support for serializing all
   /// types of dictionaries as a collection of KeyValuePair items (in array form), in order
   /// to alleviate the need for complex types to serialize their dictionaries manually.
   /// </summary>
   /// <typeparam name="TKey"></typeparam>
   /// <typeparam name="TValue"></typeparam>
   public class DictionaryAsArrayConverter<TKey, TValue> : JsonConverter
   {
      /// <summary>
      /// Exact IDictionary&lt;TKey, TValue&gt; only; concrete dictionary types do not match
      /// CanConvert.
      /// </summary>
      private readonly Type _targetType = typeof(IDictionary<TKey, TValue>);

      /// <summary>
      /// Flags this converter as being able to convert the given objec type.
      /// </summary>
      /// <param name="objectType"></param>
      /// <returns>True if the given object type is an IDictionary, false otherwise.</returns>
      public override bool CanConvert(Type objectType)
      {
         //since we're registering this converter by type, we only need to check against our single supported type here
         return objectType == _targetType;
      }

      /// <summary>
      /// Deserializes json data into an IDictionary
      /// </summary>
      /// <param name="reader"></param>
      /// <param name="objectType"></param>
      /// <param name="existingValue"></param>
      /// <param name="serializer"></param>
      /// <returns></returns>
      public override object ReadJson(
         JsonReader reader,
         Type objectType,
         object existingValue,
         JsonSerializer serializer )
      {
         var kvps = serializer.Deserialize<KeyValuePair<TKey, TValue>[]>(reader);
         if (kvps == null)
            return null;
         // Duplicate keys in the array make ToDictionary throw; a JSON null array yields null
         // above.
         IDictionary<TKey, TValue> result = kvps.ToDictionary(kvp => kvp.Key, kvp => kvp.Value);

         // Converted only when the requested type is ConcurrentDictionary; every other type gets a
         // plain Dictionary.
         if (objectType == typeof(ConcurrentDictionary<TKey, TValue>))
            result = new ConcurrentDictionary<TKey, TValue>(result);

         //we currently disregard targetType, because we are always going to deserialize as an IDictionary
         //this is because the current json deserializer, Json.Net, by default assumes all keys in a Dictionary are strings,
         //regardless of the Dictionary's actual key type, so we have to wait until we have a reference to the underlying
         //object to attempt to convert, and  so this json handler isn't currently generic enough to warrant trying to deserialize
         //to anything other than an IDictionary
         return result;
      }

      /// <summary>
      /// Serializes an IDictionary as an array of KeyValuePairs 
      /// </summary>
      /// <param name="writer"></param>
      /// <param name="value"></param>
      /// <param name="serializer"></param>
      public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
      {
         // Example: {a:1,b:2} is written as [{"Key":"a","Value":1},{"Key":"b","Value":2}], which
         // keeps non-string keys intact.
         var items = ((IDictionary<TKey, TValue>)value).AsEnumerable().ToArray();
         serializer.Serialize(writer, items);
      }
   }
}
