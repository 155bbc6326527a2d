/*
 * Root of an extracted chart: scalar chart settings plus nested title, legend, axes, plot area and
 * chart area objects.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Chart
{
    public ChartType? ChartType { get; set; }

    public int? ChartStyle { get; set; }

    /// <summary>
    /// HasTitle and Title are stored separately, so Title can be null or set whatever the flag
    /// says.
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

    /// <summary>
    /// Upward link to the Shape that holds this chart, unlike the other reference fields, which
    /// point down to parts of the chart.
    /// </summary>
    public Shape ParentShape { get; set; }
}
