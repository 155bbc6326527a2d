/*
 * One chart axis: its type, group and category kind, an optional title string, scale bounds and
 * scale type, and whether plotting order is reversed.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class ChartAxis
    {
        public ChartAxisType? Type { get; set; }
        public ChartAxisGroup? AxisGroup { get; set; }
        public ChartCategoryType? CategoryType { get; set; }
        public bool? HasTitle { get; set; }
        public string AxisTitle { get; set; }
        public double? MinimumScale { get; set; }
        public double? MaximumScale { get; set; }
        public ChartScaleType? ScaleType { get; set; }
        public bool? ReversePlotOrder { get; set; }
    }
}
