/*
 * Write-only Json.NET converter that serializes a ComponentApplicationState as a plain
 * string-keyed dictionary. It uses its own serializer with ConverterContractResolver.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
	public class ComponentApplicationStateConverter : JsonConverter
	{
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			// Copying into a plain Dictionary means the resolver's exact-type lookup does not
			// route the value back to this converter. The new serializer applies camel-casing and
			// the shared converters to nested values. If the value is not an IDictionary<string,
			// object>, the cast gives null and the Dictionary constructor throws.
			var json = JToken.FromObject(new Dictionary<string, object>(value as IDictionary<string, object>), JsonSerializer.Create(new JsonSerializerSettings
			{
				ContractResolver = new ConverterContractResolver(),
			}));
			
			json.WriteTo(writer);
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
			return objectType == typeof(ComponentApplicationState);
		}
	}
}
