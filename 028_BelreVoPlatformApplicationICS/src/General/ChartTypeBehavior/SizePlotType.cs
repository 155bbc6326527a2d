using System.ComponentModel;

using BelreVo.Platform.Application.ICS.General.Serialization;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    /// <summary>
    /// Customize how the plots should be sized on a multiplot chart
    /// </summary>
    [JsonConverter(typeof (SizePlotTypeFormatJsonConverter))]
    public enum SizePlotType
    {
        /// <summary>
        /// A custom converter serialises this enum, so changing names or descriptions affects
        /// stored layouts.
        /// </summary>
        [Description("Default")]
        Default,
        [Description("Equally Size Plots")]
        EquallySizePlots,
        /// <summary>
        /// The top plot is given a fixed larger share, as the name says.
        /// </summary>
        [Description("TopSizePlot65")]
        TopSizePlot65
    }
}
