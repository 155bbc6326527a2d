/*
 * Selects which series get statistics: none, the first series in each plot, or all series; each
 * member has a resource key, an upper-case TypeAlias and a Description.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General
{
    public enum StatsDisplayType
    {
        [DisplayDescription("None", typeof(GeneralResources)), TypeAlias("NONE"), Description("None")]
        None = 0,
        [DisplayDescription("FirstSeriesInEachPlot", typeof(GeneralResources)), TypeAlias("FIRST"), Description("First Series in Each Plot")]
        FirstSeries = 1,
        [DisplayDescription("AllSeriesInEachPlot", typeof(GeneralResources)), TypeAlias("ALL"), Description("All Series in Each Plot")]
        AllSeries = 2
    }
}
