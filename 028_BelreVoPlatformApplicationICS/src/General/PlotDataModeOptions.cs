/*
 * Lists five plot data modes, each with a Description and an XMLName equal to the member name, and
 * uses EnumTypeDescriptionJsonConverter for JSON; ChartDefault is the zero value.
 */
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.General
{
    [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<PlotDataModeOptions>))]
    public enum PlotDataModeOptions
    {
        [Description("ChartDefault")]
        [XMLName("ChartDefault")]
        ChartDefault,
        [Description("Index")]
        [XMLName("Index")]
        Index,
        [Description("Relative")]
        [XMLName("Relative")]
        Relative,
        [Description("Absolute")]
        [XMLName("Absolute")]
        Absolute,
        [Description("IndexComps")]
        [XMLName("IndexComps")]
        IndexComps
    };
}
