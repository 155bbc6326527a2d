/*
 * Lists the two x-axis kinds, NoOp and Tenor, each with a Description and an IsSingleton flag, and
 * uses EnumTypeDescriptionJsonConverter for JSON.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Platform.Application.ICS.General.Axis
{
    [JsonConverter(typeof (EnumTypeDescriptionJsonConverter<XAxisType>))]
    public enum XAxisType
    {
        [Description("NoOp")]
        [IsSingleton(true)]
        NoOp,
        [Description("Tenor")]
        [IsSingleton(false)]
        Tenor
    }
}
