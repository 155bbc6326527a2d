using Newtonsoft.Json;
using System;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
	/// <summary>
	/// Converter designed for writing bool settings in the session settings files as numbers ('0' or '1'), instead of 'true' or 'false'.
	/// This helps keep compatibility with legacy applications. 
	/// </summary>
	public class BoolToIntJsonConverter : JsonConverter
	{
		/// <summary>
		/// Writes bools as 1 or 0 so older readers of the settings file still understand it.
		/// </summary>
		public override bool CanConvert(Type objectType)
		{
			return objectType == typeof(bool);
		}

		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			var num = (bool) value;
			writer.WriteValue(num ? 1 : 0);
		}

		public override object ReadJson(JsonReader reader, Type objectType, object existingValue,
			JsonSerializer serializer)
		{
			if (objectType == typeof(bool))
			{
				// Any number other than 1 reads as false. A non-integer value throws
				// FormatException.
				var num = int.Parse(reader.Value.ToString());
				return num == 1;
			}

			throw new NotImplementedException();
		}
	}
}
