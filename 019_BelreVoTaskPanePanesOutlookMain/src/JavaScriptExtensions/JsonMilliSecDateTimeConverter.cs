/*
 * Json.NET converter that stores DateTime values as whole milliseconds since the Unix epoch in
 * UTC.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions {
	using Newtonsoft.Json;
	using Newtonsoft.Json.Converters;
	using System;

	public class JsonMilliSecDateTimeConverter : DateTimeConverterBase {
		public static DateTime Epoch => _epoch;

		private static DateTime _epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

		/// <summary>
		/// Parses the token's text as an integer count. For example, 1500 gives the epoch plus 1.5
		/// seconds, as a UTC DateTime.
		/// </summary>
		public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer) {
			// ms since epoch
			double jsMSec = long.Parse(reader.Value.ToString());
			return _epoch.AddMilliseconds(jsMSec);
		}

		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) {
			var dt = (DateTime)value;
			// Local values are converted to UTC first, and the cast truncates fractions, so 1.9 ms
			// is written as 1.
			long jsMSec = (long)dt.ToUniversalTime().Subtract(_epoch).TotalMilliseconds;
			writer.WriteValue(jsMSec);
		}
	}
}
