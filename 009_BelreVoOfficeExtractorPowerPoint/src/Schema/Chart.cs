/*
 * Chart description that nests title, legend, axes, plot area and chart area objects under flat
 * nullable settings for type, style, elevation, rotation, perspective and plotting options.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using System.Collections.Generic;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    public class Chart
    {
        public ChartType? ChartType { get; set; }
        public int? ChartStyle { get; set; }
        /// <summary>
        /// HasTitle is stored apart from Title, and nothing here keeps them in step, so check the
        /// object for null rather than trusting the flag alone.
        /// </summary>
        public bool? HasTitle { get; set; }
        public ChartTitle Title { get; set; }
        public bool? HasLegend { get; set; }
        public ChartLegend Legend { get; set; }
        public bool? HasDataTable { get; set; }
        public IList<ChartAxis> Axes { get; set; }
        public ChartPlotArea PlotArea { get; set; }

        public ChartArea ChartArea { get; set; }
        public int? Elevation { get; set; }
        public int? Rotation { get; set; }
        public int? Perspective { get; set; }
        public ChartBarShape? BarShape { get; set; }
        public RowCol? PlotBy { get; set; }
        public DisplayBlanksAs? DisplayBlanksAs { get; set; }
        public bool? ShowDataLabelsOverMaximum { get; set; }
        public int? ChartGroupCount { get; set; }
    }
}
