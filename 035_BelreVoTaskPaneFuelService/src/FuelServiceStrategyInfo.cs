/*
 * Describes, as JSON-bound data, how one mapped service name is routed: primary and secondary
 * service ids, a strategy, a timing-log flag, a cache expiry and per-order call overrides.
 * ServiceRouter reads it to build the matching strategy object.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.TaskPane.FuelService
{
    public class FuelServiceStrategyInfo
    {
        /// <summary>
        /// Serialized by name rather than number. Any value the router doesn't match falls back to
        /// primary-only.
        /// </summary>
        [JsonConverter(typeof(StringEnumConverter))]
        public enum ServiceStrategy
        {
            PrimaryOnly,
            PrimaryFailoverSecondary,
            PrimaryLogSecondary,
            PrimaryFailoverAndLogSecondary
        }

        public FuelServiceStrategyInfo()
        {
            Primary = "";
            // An empty Secondary means no secondary service, and the router then passes null for
            // it.
            Secondary = "";
            Strategy = ServiceStrategy.PrimaryOnly;
            LogTiming = false;
            // Returned unchanged by ServiceRouter.ExpiryHours; 0 is also the answer given for
            // unmapped services.
            Expiry = 0;
            PrimaryServiceOverrides = new ServiceInvokeOverrides.Overrides();
            SecondaryServiceOverrides = new ServiceInvokeOverrides.Overrides();
        }

        public bool LogTiming { get; set; }
        public int Expiry { get; set; }

        public ServiceInvokeOverrides.Overrides PrimaryServiceOverrides { get; set; }
        public ServiceInvokeOverrides.Overrides SecondaryServiceOverrides { get; set; }
        
        public string Primary { get; set; }
        public string Secondary { get; set; }
        public ServiceStrategy Strategy { get; set; }
    }
}
