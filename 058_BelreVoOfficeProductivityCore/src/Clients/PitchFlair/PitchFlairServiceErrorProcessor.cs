using BelreVo.Office.Productivity.Core.DataService.Exceptions;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair
{
    /// <summary>
    /// This class is designed to take an error response from the PitchFlair TSC service
    /// and process it to be thrown as a C# exception.
    /// </summary>
    public class PitchFlairServiceErrorProcessor : IPitchFlairServiceErrorProcessor
    {
        /// <summary>
        /// Error JSON is read with camelCase names, unlike the request body, which keeps the
        /// default casing.
        /// </summary>
        private static readonly JsonSerializerSettings ErrorResponseDeserializationSettings = new JsonSerializerSettings
        {
            ContractResolver = new CamelCasePropertyNamesContractResolver()
        };

        public void ProcessErrorResponse(string responseData)
        {
            // This assumes the body parses to an error with a non-null Error; otherwise a
            // NullReferenceException or JsonException is thrown instead of
            // PitchFlairServiceException.
            var error = JsonConvert.DeserializeObject<PitchFlairError>(responseData, ErrorResponseDeserializationSettings);
            throw new PitchFlairServiceException(error.Error.Message, error);
        }
    }
}
