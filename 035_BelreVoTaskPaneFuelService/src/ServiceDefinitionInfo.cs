/*
 * JSON-bound description of one back-end service. ServiceRouter builds a DataDirectService only
 * for the DataDirect type, and it never reads Url.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceDefinitionInfo
    {
        [JsonConverter(typeof(StringEnumConverter))]
        public enum ServiceType
        {
            RunApp,
            TORVOZO,
            DataDirect
        }
        public ServiceDefinitionInfo()
        {
            Type = ServiceType.DataDirect;
            // Both -1 values match ServiceBase's unset sentinels, so DataDirectService keeps its
            // defaults unless these are set.
            Timeout = -1;
            ServiceName = "";
            LongRunningDeadline = -1;
        }

        public ServiceType Type { get; set; }
        public string Url { get; set; }
        public int Timeout { get; set; }
        public string ServiceName { get; set; }
        public int LongRunningDeadline { get; set; }
    }
}
