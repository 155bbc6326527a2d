/*
 * Newtonsoft converters that write Size and Point as small JSON objects with named integer fields
 * and read them back field by field. A Size of 300 by 500 is written as
 * {"Width":300,"Height":500}, and a Point of (10, -20) as {"X":10,"Y":-20}. The settings reader
 * passes both converters to the store, so stored float sizes and locations use this shape.
 */
#region Imports

using System;
using System.Drawing;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

#endregion Imports

namespace BelreVo.TaskPane.Popout
{
	/// <summary>
	/// JSON converter class to write/read a serialized Size
	/// </summary>
	public class SizeConverter : JsonConverter
	{
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			var size = (Size)value;
			JObject o = new JObject {
				{ "Width", size.Width },
				{ "Height", size.Height },
			};
			serializer.Serialize(writer, o);
		}

		public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
		{
			// The whole object is read first, and then each named field is cast to int.
			var o = serializer.Deserialize<JObject>(reader);
			var w = (int)o["Width"];
			var h = (int)o["Height"];
			return new Size(w, h);
		}

		public override bool CanConvert(Type objectType)
		{
			return objectType == typeof(Size);
		}
	}

	/// <summary>
	/// JSON converter class to write/read a serialized Point
	/// </summary>
	public class PointConverter : JsonConverter
	{
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			Point point = (Point)value;
			var o = new JObject { { "X", point.X }, { "Y", point.Y } };
			serializer.Serialize(writer, o);
		}

		public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
		{
			var o = serializer.Deserialize<JObject>(reader);
			var x = (int)o["X"];
			var y = (int)o["Y"];
			return new Point(x, y);
		}

		public override bool CanConvert(Type objectType)
		{
			return objectType == typeof(Point);
		}
	}
}
