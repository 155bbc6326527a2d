/*
 * Serializes any object to JSON with camel-cased property names through one shared settings
 * instance, and can also wrap that JSON as a quoted, escaped string literal.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;


public static class JsonHelper
{
    // Only define settings once
    private static readonly JsonSerializerSettings camelCaseSerializationSettings = new JsonSerializerSettings
    {
        ContractResolver = new CamelCasePropertyNamesContractResolver()
    };

    public static string SerializeToCamelCaseJson<T>(this T obj)
    {
        return JsonConvert.SerializeObject(obj, camelCaseSerializationSettings);
    }

    public static string SerializeAndEncodeToCamelCaseJson<T>(this T obj)
    {
        // JsonConvert.ToString quotes and escapes the JSON, so {"a":1} becomes "{\"a\":1}".
        return JsonConvert.ToString(SerializeToCamelCaseJson(obj));
    }
}
