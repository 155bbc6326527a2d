/*
 * Writes string-to-string dictionaries as JSON objects whose property names are the keys exactly
 * as stored. Reading delegates to a fresh serializer that has the caller's converters, minus this
 * one, and its contract resolver.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Services.Converters
{
	/// <summary>
	/// Serializes and deserializes string-to-string dictionaries without
	/// applying the globally configured key casing.
	/// </summary>
	public class PreserveDictionaryKeyCaseConverter : JsonConverter
	{
		public override bool CanConvert(Type objectType)
		{
			// Matches any type assignable to IDictionary<string, string>, so Dictionary<string,
			// string> and read-only wrappers are both handled.
			return typeof(IDictionary<string, string>).IsAssignableFrom(objectType);
		}

		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			if (value is not IDictionary<string, string> dictionary)
			{
				throw new ArgumentException("Value must be of IDictionary<string, string>");
			}

			writer.WriteStartObject();
			foreach (var kvp in dictionary)
			{
				// The key is written directly rather than passed through the contract resolver, so
				// a key such as "FooBar" stays "FooBar" even under camel-case settings.
				writer.WritePropertyName(kvp.Key);
				serializer.Serialize(writer, kvp.Value);
			}
			writer.WriteEndObject();
		}

		public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
		{
			var plainSerializer = new JsonSerializer();
			foreach (var converter in serializer.Converters)
			{
				// This converter is left out so that deserializing the same type does not re-enter
				// ReadJson endlessly.
				if (converter != this)
				{
					plainSerializer.Converters.Add(converter);
				}
			}

			// Only the converters and the contract resolver are carried over; every other setting
			// of the incoming serializer takes the JsonSerializer defaults.
			plainSerializer.ContractResolver = serializer.ContractResolver;
			return plainSerializer.Deserialize(reader, objectType);
		}
	}
}
