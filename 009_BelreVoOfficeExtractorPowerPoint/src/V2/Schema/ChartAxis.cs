/*
 * One chart axis: its type, group and category kind, an optional title, and scale bounds.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ChartAxis
{
    public ChartAxisType? Type { get; set; }

    public ChartAxisGroup? AxisGroup { get; set; }

    public ChartCategoryType? CategoryType { get; set; }

    public bool? HasTitle { get; set; }

    public string AxisTitle { get; set; }

    /// <summary>
    /// Minimum and maximum are separate nullables, so either bound can be absent on its own.
    /// </summary>
    public double? MinimumScale { get; set; }

    public double? MaximumScale { get; set; }

    public ChartScaleType? ScaleType { get; set; }

    public bool? ReversePlotOrder { get; set; }
}
