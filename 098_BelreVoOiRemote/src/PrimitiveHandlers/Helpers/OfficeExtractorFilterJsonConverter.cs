using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor;
using Newtonsoft.Json;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers;

/// <summary>
/// Provides flexible JSON deserialization for Office document query templates.
/// Handles multiple input formats to support both simple and advanced query structures.
/// </summary>
public class OfficeExtractorFilterJsonConverter : JsonConverter
{
    /// <summary>
    /// Determines whether the specified type can be converted using this converter.
    /// </summary>
    /// <param name="objectType">The type to test.</param>
    /// <returns>True if the type implements IRunOfficeExtractorFilterDto and is a concrete class.</returns>
    public override bool CanConvert(Type objectType)
    {
        // Only concrete classes qualify, because ReadJson builds the instance with
        // Activator.CreateInstance, which needs a public parameterless constructor.
        return typeof(IRunOfficeExtractorFilterDto).IsAssignableFrom(objectType)
            && objectType.IsClass
            && !objectType.IsAbstract;
    }

    /// <summary>
    /// Reads and converts JSON to Office document query template objects.
    /// Supports multiple input formats:
    /// - Boolean: true/false values
    /// - Object: Detailed query options with Include property
    /// </summary>
    /// <param name="reader">The JsonReader to read from.</param>
    /// <param name="objectType">The type to deserialize to.</param>
    /// <param name="existingValue">The existing value being populated.</param>
    /// <param name="serializer">The calling serializer.</param>
    /// <returns>The deserialized IRunOfficeExtractorFilterDto object or null.</returns>
    /// <exception cref="JsonSerializationException">Thrown when the JSON format is unexpected.</exception>
    public override object? ReadJson(
        JsonReader reader,
        Type objectType,
        object? existingValue,
        JsonSerializer serializer)
    {
        // A JSON null becomes a null filter instead of an instance whose Include is unset.
        if (reader.TokenType == JsonToken.Null)
        {
            return null;
        }

        switch (reader.TokenType)
        {
            // The shorthand true or false maps to a new DTO with only Include set, so the bare
            // value true means the same as {"include": true}.
            case JsonToken.Boolean:
                var queryTemplate = (IRunOfficeExtractorFilterDto)Activator.CreateInstance(objectType);
                queryTemplate.Include = (bool?)reader.Value;
                return queryTemplate;

            case JsonToken.StartObject:
                // An existingValue is ignored; objects are always populated into a fresh instance.
                object? instance = Activator.CreateInstance(objectType);
                serializer.Populate(reader, instance);
                return instance;

            // Numbers, strings and arrays are rejected, so callers must send either a boolean or
            // an object.
            default:
                throw new JsonSerializationException(
                    $"Unexpected token {reader.TokenType} when parsing {objectType.Name}. " +
                    $"Expected boolean or object.");
        }
    }

    /// <summary>
    /// Not used, as this converter is read-only.
    /// </summary>
    public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
    {
    }

    /// <summary>
    /// This converter is read-only. Writing is handled by default serialization.
    /// </summary>
    public override bool CanWrite => false;
}
