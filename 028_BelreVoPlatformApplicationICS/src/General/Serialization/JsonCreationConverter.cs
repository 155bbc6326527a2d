using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
	/// <summary>
	/// Abstract base class for all Json Api converters.
	/// </summary>
	/// <typeparam name="T">Specific type of object to be processed.</typeparam>
	public abstract class JsonCreationConverter<T> : JsonConverter
	{
		/// <summary>
		/// Constructs the object.
		/// </summary>
		/// <param name="objectType">The type of the object.</param>
		/// <param name="jObject">The object.</param>
		/// <returns>The constructed object.</returns>
		protected abstract T Create(Type objectType, JObject jObject);

		/// <summary>
		/// This method is called before assigning default values to optional properties.
		/// Use this if you need to construct something based on the deserialized data, that the default,
		/// optional property assignment will need.  For instance, default properteries might rely on a collection
		/// that needs to be constructed by JSON before processing the defaults.
		/// </summary>
		/// <param name="jObject">The object.</param>
		/// <param name="target">The target.</param>
		protected virtual void AssignPropertyPreDefaults(JObject jObject, T target)
		{
		}

		/// <summary>
		/// This method is called after writing out optional property defaults (and any 
		/// other pre-defaults).  Use this if your object needs to be transformed somehow,
		/// such that the Json can't be used to construct your object without transforming its data.
		/// </summary>
		/// <param name="jObject">The object.</param>
		/// <param name="target">The target.</param>
		protected virtual void AssignPropertyPostDefaults(JObject jObject, T target)
		{
		}

		/// <summary>
		/// Returns true if the converter can convert the specified object type.
		/// </summary>
		/// <param name="objectType">The type of the object.</param>
		/// <returns>
		/// True if the converter can convert the specified object type.
		/// </returns>
		public override bool CanConvert(Type objectType)
		{
			// This also matches subclasses of T, so Create receives the concrete requested type
			// and can build the right derived object.
			return typeof(T).IsAssignableFrom(objectType);
		}

		/// <summary>
		/// Returns false so that writing falls back to the default serialization.
		/// </summary>
		public override bool CanWrite
		{
			get { return false; }
		}

		/// <summary>
		/// Reads the json.
		/// </summary>
		/// <param name="reader">The reader.</param>
		/// <param name="objectType">Type of the object.</param>
		/// <param name="existingValue">The existing value.</param>
		/// <param name="serializer">The serializer.</param>
		/// <returns>A <typeparam name="T"/> specific object.</returns>
		public override object ReadJson(JsonReader reader, Type objectType, object existingValue,
			JsonSerializer serializer)
		{
			// The JSON object is loaded fully first, so both Create and the hook methods can
			// inspect any property before population.
			JObject jObject = JObject.Load(reader);

			// Create must return a non-null instance, because Populate fills an existing object
			// and cannot construct one.
			T target = Create(objectType, jObject);

			//Assign objects that are required by all allocations of this object.
			AssignPropertyPreDefaults(jObject, target);

			//We read the JObject, which is the JSON object represented by the reader.
			//It goes through the properties of the class, as previously defined, and assigns a value
			//to each property that is read out from the JSON input.
			//We assign defaults to the object AFTER assigning the values from JSON.
			serializer.Populate(jObject.CreateReader(), target);

			//Post content assignment: sometimes we need to do final modifications to the object
			//to apply internal consistency, if the default serialization is not sufficient.
			AssignPropertyPostDefaults(jObject, target);

			// The order is fixed: create, pre hook, populate from JSON, post hook. The post hook
			// therefore sees the values read from the JSON.
			return target;
		}

		/// <summary>
		/// Writes the json.
		/// </summary>
		/// <param name="writer">The writer.</param>
		/// <param name="value">The value.</param>
		/// <param name="serializer">The serializer.</param>
		public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
		{
			// '[Json]'-annotated properties are all serialized and deserialized using default methods.
			// By default, accessible - but not annotated - properties will not be serialized or deserialized.
			serializer.Serialize(writer, value);
		}
	}
}
