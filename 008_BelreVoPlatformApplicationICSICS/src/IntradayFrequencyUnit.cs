/*
 * Intraday frequency units, each tagged with a Description code (0, S, M, H) and serialized
 * through Core.EnumTypeDescriptionJsonConverter.
 */
using System.ComponentModel;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    [JsonConverter(typeof(Core.EnumTypeDescriptionJsonConverter<IntradayFrequencyUnit>))]
    public enum IntradayFrequencyUnit {
        [Description("0")] AllTicks,
        [Description("S")] Second,
        [Description("M")] Minute,
        [Description("H")] Hour
    }
}
