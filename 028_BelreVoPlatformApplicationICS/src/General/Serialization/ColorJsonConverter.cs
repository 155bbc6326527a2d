using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
	/// <summary>
	/// This class is designed to serialize and de-serialize a <see cref="Color"/> object.
	/// </summary>
	public class ColorJsonConverter : JsonConverter
	{
		/// <summary>
		/// Whether or not this converter can handle conversion of a certain type.
		/// </summary>
		/// <param name="objectType">The type.</param>
		/// <returns>True, if this converter can handle this conversion; false otherwise</returns>
		public override bool CanConvert(Type objectType)
		{
			// Colours are stored as an object with Red, Green and Blue byte values, for example
			// {"Red":255,"Green":0,"Blue":0}.
			return objectType == typeof(Color);
		}

		/// <summary>
		/// This always throws. The compiler cannot see that, so the callers still treat the out
		/// values as assigned.
		/// </summary>
		private void ThrowInvalidFormatException()
		{
			throw new JsonSerializationException("Invalid format.");
		}

		/// <summary>
		/// Reads the json.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="objectType">Type of the object.</param>
		/// <param name="existingValue">The existing value.</param>
		/// <param name="serializer">The serializer.</param>
		/// <returns>A Color.</returns>
		// ReSharper disable once RedundantNameQualifier
		public override object ReadJson(JsonReader reader, System.Type objectType, object existingValue,
			JsonSerializer serializer)
		{
			// A component outside 0 to 255 fails here during the byte conversion, before the key
			// checks run.
			Dictionary<string, byte> colorMap = serializer.Deserialize<Dictionary<string, byte>>(reader);

			if (!colorMap.TryGetValue("Red", out var red))
			{
				ThrowInvalidFormatException();
			}

			if (!colorMap.TryGetValue("Green", out var green))
			{
				ThrowInvalidFormatException();
			}

			if (!colorMap.TryGetValue("Blue", out var blue))
			{
				ThrowInvalidFormatException();
			}

			//An Alpha value is not given to us (but the constructor we need to rely on requires an Alpha)
			//SO, we just use the constant '255' for the alpha.
			return Color.FromRgb(red, green, blue);
		}

		/// <summary>
		/// Writes the json.
		/// </summary>
		/// <param name="writer">The writer.</param>
		/// <param name="value">The value.</param>
		/// <param name="serializer">The serializer.</param>
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			// NOTE: Windows Media Color has A, R, G, B properties, but this converter will currently only
			// serialize R, G, B.
			var color = (Color) value;

			// Alpha is dropped, so any transparency is lost on a save and load round trip; reading
			// always yields an opaque colour.
			var colorAttributes = new Dictionary<string, byte>
			{
				{"Red", color.R},
				{"Green", color.G},
				{"Blue", color.B}
			};

			serializer.Serialize(writer, colorAttributes);
		}
	}
}
