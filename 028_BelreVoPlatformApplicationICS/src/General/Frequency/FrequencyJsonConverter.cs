using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General.Frequency
{
	/// <summary>
	/// This class is a place holder for the frequency json serializer and de-serializer.
	/// </summary>
	public class FrequencyJsonConverter : JsonConverter
	{
		/// <summary>
		/// The frequency is stored as a JSON string nested inside the settings JSON, holding
		/// Interval, UnitType and UnitId.
		/// </summary>
		[Serializable]
		[JsonObject(MemberSerialization.OptIn)]
		private class FrequencyKey
		{
			[JsonProperty("Interval")]
			private readonly int _interval;

			[JsonProperty("UnitType")]
			private readonly FrequencyType _unitType;

			[JsonProperty("UnitId")]
			private readonly string _unitId;

			public int Interval => _interval;

			public FrequencyType UnitType => _unitType;

			public string UnitId => _unitId;

			/// <summary>
			/// Deserialization runs through this constructor, so legacy ids are rewritten every
			/// time a saved frequency is loaded.
			/// </summary>
			[JsonConstructor]
			private FrequencyKey(int interval, FrequencyType unitType, string unitId)
			{
				_interval = interval;
				_unitType = unitType;
				_unitId = unitId;

				// Fix use cases where the unit type is 0 (Seconds, Ticks)
				// Convert legacy savings to Ids
				if (unitType == FrequencyType.Intraday)
				{
					// The serialized unit type is 0 for Ticks, we want to fix this and preserve 
					// this frequency for the Ticks unit specifically.
					if (unitId == "0")
					{
						// Use the Ticks unit, serialized 0.
						_unitId = FrequencyUnit.Ticks.Id;
					}

					// Fix legacy frequencies to the new Ids
					if (unitId == "S")
					{
						// The checks compare the original unitId, not _unitId, so a value
						// rewritten by one check is never matched again by a later one.
						_unitId = FrequencyUnit.Seconds.Id;
					}

					if (unitId == "M")
					{
						_unitId = FrequencyUnit.Minutes.Id;
					}

					if (unitId == "H")
					{
						_unitId = FrequencyUnit.Hours.Id;
					}
				}
			}

			/// <summary>
			/// Used only when writing. The stored values are copied straight from the setting, with
			/// no legacy mapping.
			/// </summary>
			public FrequencyKey(FrequencySetting setting)
			{
				Contract.Requires(setting != null);

				_interval = setting.Interval;
				_unitId = setting.Id;
				_unitType = setting.Type;
			}
		}

		/// <summary>
		/// Writes the json.
		/// </summary>
		/// <param name="writer">The writer.</param>
		/// <param name="value">The value.</param>
		/// <param name="serializer">The serializer.</param>
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			var frequencySetting = (FrequencySetting)value;
			var frequencyKey = new FrequencyKey(frequencySetting);

			//This is really all that you need to do to serialize.
			//Don't use the 'serializer' given to you; strings themselves are already in JSON format.
			writer.WriteValue(JsonConvert.SerializeObject(frequencyKey));
		}

		/// <summary>
		/// Reads the json.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="objectType">Type of the object.</param>
		/// <param name="existingValue">The existing value.</param>
		/// <param name="serializer">The serializer.</param>
		/// <returns>A FrequencySetting object.</returns>
		public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
		{
			if (objectType == typeof(FrequencySetting))
			{
				if (reader.TokenType == JsonToken.Null)
				{
					return null;
				}

				// Reading assumes a string token. A non-string value makes this cast or
				// the deserialization fail.
				var frequencyKey = JsonConvert.DeserializeObject<FrequencyKey>((string)reader.Value);
				// GetOrCreate is used so units and settings are looked up first and only created
				// when not already present.
				return FrequencySetting.GetOrCreate(FrequencyUnit.GetOrCreate(frequencyKey.UnitId, frequencyKey.UnitType), frequencyKey.Interval);
			}

			//invalid type - FrequencySettings for now.
			throw new NotImplementedException();
		}

		/// <summary>
		/// Whether or not this converter can handle conversion of a certain type.
		/// </summary>
		/// <param name="objectType">The type.</param>
		/// <returns>True, if this converter can handle this conversion; false otherwise</returns>
		public override bool CanConvert(Type objectType)
		{
			return objectType == typeof(FrequencySetting);
		}
	}
}
