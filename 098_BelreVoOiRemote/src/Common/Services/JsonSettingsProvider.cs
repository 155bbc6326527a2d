/*
 * Holds one shared Json.NET settings object that writes camel-case property names, skips null
 * values, and registers the app's custom converters plus string enum conversion.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using BelreVo.OiRemote.HostContext.Json;
using BelreVo.OiRemote.Common.Json;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;

namespace BelreVo.OiRemote.Common.Services
{
    public static class JsonSettingsProvider
    {
        /// <summary>
        /// Json.NET uses the first converter whose CanConvert accepts a type, so converters listed
        /// ahead of StringEnumConverter win for any enum they also handle.
        /// </summary>
        public static readonly JsonSerializerSettings DefaultJsonSerializerSettings = new JsonSerializerSettings {
            ContractResolver = new CamelCasePropertyNamesContractResolver(),
            NullValueHandling = NullValueHandling.Ignore,
            Converters = new JsonConverter[]
            {
                HostContextAppTypeConverter.Singleton,
                HostContextUiTypeConverter.Singleton,
                ExcelAvailabilityConverter.Singleton,
                new OfficeExtractorFilterJsonConverter(),
                new StringEnumConverter(),
            }
        };
    }
}
