using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Represents all the information needed to set a chart's group.
    /// </summary>
    public class ChartGroupInfo
    {
        /// <summary>
        /// Index of a chart group.
        /// </summary>
        [JsonProperty("index")]
        public int Index { get; set; }

        /// <summary>
        /// Sets or returns the space between data points or clusters of data points in a chart.
        /// </summary>
        [JsonProperty("gapWidth")]
        public int? GapWidth { get; set; }

        /// <summary>
        /// Sets or returns the overlap between the bars or columns on a bar/column chart.
        /// </summary>
        [JsonProperty("overlap")]
        public int? Overlap { get; set; }

        /// <summary>
        /// Indicates whether colors are automatically varied by data point. This is valid only for pie charts and line charts that have only one series.
        /// </summary>
        [JsonProperty("varyByCategories")]
        public bool? VaryByCategories { get; set; }

        /// <summary>
        /// Sets or returns the angle of the first slice of a pie chart or doughnut chart.
        /// </summary>
        [JsonProperty("firstSliceAngle")]
        public int? FirstSliceAngle { get; set; }

        /// <summary>
        /// Sets or returns the doughnut hole size of a hole doughnut chart.
        /// </summary>
        [JsonProperty("doughnutHoleSize")]
        public int? DoughnutHoleSize { get; set; }

        /// <summary>
        /// Indicates what information will be used to determine which values to plot in the second plot of a split chart.
        /// </summary>
        [JsonProperty("splitType")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlChartSplitType? SplitType { get; set; }

        /// <summary>
        /// Indicates the point at which the series are of equal size in a split chart.
        /// </summary>
        [JsonProperty("splitValue")]
        public double? SplitValue { get; set; }

        /// <summary>
        /// Indicates the size of the second plot area, relative to the first plot, as a percentage.
        /// </summary>
        [JsonProperty("secondPlotSize")]
        public int? SecondPlotSize { get; set; }

        /// <summary>
        /// Sets or returns how the bubble size will be scaled on a bubble chart.
        /// </summary>
        [JsonProperty("bubbleScale")]
        public int? BubbleScale { get; set; }

        /// <summary>
        /// Indicates whether negative bubbles appear on a bubble chart.
        /// </summary>
        [JsonProperty("showNegativeBubbles")]
        public bool? ShowNegativeBubbles { get; set; }

        /// <summary>
        /// Represents what the size of individual bubbles are based on in a bubble chart.
        /// </summary>
        [JsonProperty("sizeRepresents")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlSizeRepresents? SizeRepresents { get; set; }

        /// <summary>
        /// Indicates whether series lines are visible on this chart group.
        /// </summary>
        [JsonProperty("hasSeriesLines")]
        public bool? HasSeriesLines { get; set; }

        /// <summary>
        /// Indicates whether drop lines are visible on this chart group.
        /// </summary>
        [JsonProperty("hasDropLines")]
        public bool? HasDropLines { get; set; }

        /// <summary>
        /// Indicates whether high or low lines are visible on this chart group.
        /// </summary>
        [JsonProperty("hasHiLoLines")]
        public bool? HasHiLoLines { get; set; }

        /// <summary>
        /// Indicates whether up or down bars are visible on this chart group.
        /// </summary>
        [JsonProperty("hasUpDownBars")]
        public bool? HasUpDownBars { get; set; }

        /// <summary>
        /// Specifies the axis group type of this chart group.
        /// </summary>
        [JsonProperty("axisGroup")]
        [JsonConverter(typeof(StringEnumConverter))]
        public XlAxisGroup? AxisGroup { get; set; }

        public ChartGroupInfo()
        {
        }

        /// <summary>
        /// Reads a chart group of Excel (ChartInfo's full detail); Index is 0-based, as the
        /// groups' collection is 1-based. A setting the chart type lacks stays unset.
        /// </summary>
        public ChartGroupInfo(dynamic group)
        {
            ChartStyleReader.TryRead(() => (int)group.Index - 1, v => Index = v);
            ChartStyleReader.TryRead(() => (int)group.GapWidth, v => GapWidth = v);
            ChartStyleReader.TryRead(() => (int)group.Overlap, v => Overlap = v);
            ChartStyleReader.TryRead(() => (bool)group.VaryByCategories, v => VaryByCategories = v);
            ChartStyleReader.TryRead(() => (int)group.FirstSliceAngle, v => FirstSliceAngle = v);
            ChartStyleReader.TryRead(() => (int)group.DoughnutHoleSize, v => DoughnutHoleSize = v);
            ChartStyleReader.TryRead(() => (XlChartSplitType)group.SplitType, v => SplitType = v);
            ChartStyleReader.TryRead(() => (double)group.SplitValue, v => SplitValue = v);
            ChartStyleReader.TryRead(() => (int)group.SecondPlotSize, v => SecondPlotSize = v);
            ChartStyleReader.TryRead(() => (int)group.BubbleScale, v => BubbleScale = v);
            ChartStyleReader.TryRead(() => (bool)group.ShowNegativeBubbles, v => ShowNegativeBubbles = v);
            ChartStyleReader.TryRead(() => (XlSizeRepresents)group.SizeRepresents, v => SizeRepresents = v);
            ChartStyleReader.TryRead(() => (bool)group.HasSeriesLines, v => HasSeriesLines = v);
            ChartStyleReader.TryRead(() => (bool)group.HasDropLines, v => HasDropLines = v);
            ChartStyleReader.TryRead(() => (bool)group.HasHiLoLines, v => HasHiLoLines = v);
            ChartStyleReader.TryRead(() => (bool)group.HasUpDownBars, v => HasUpDownBars = v);
            ChartStyleReader.TryRead(() => (XlAxisGroup)group.AxisGroup, v => AxisGroup = v);
        }
    }
}
