/*
 * Top panel choices, None or PriceChangeMonitor, with EnumTypeDescriptionJsonConverter for JSON;
 * PriceChangeMonitor's Description and resource key are both PCM rather than its member name.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Platform.Application.ICS.General
{
    [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<TopPanelPlugins>))]
    public enum TopPanelPlugins
    {
        [DisplayDescription("None", typeof(GeneralResources))]
        [Description("None")]
        None,
        [Description("PCM")]
        [DisplayDescription("PCM", typeof(GeneralResources))]
        PriceChangeMonitor
    }
}
