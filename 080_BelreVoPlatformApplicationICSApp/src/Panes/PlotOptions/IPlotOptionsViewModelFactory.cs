using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// Creates the plot options' view models for the chart type of the containing chart.
    /// </summary>
    public interface IPlotOptionsViewModelFactory
    {
        PlotViewModel CreatePlot(PlotOptionsViewModel plotOptions, PlotProxy plot);
        SeriesViewModel CreateSeries(PlotViewModel plot, SeriesProxy series);
        SeriesGroupViewModel CreateSeriesGroup( PlotViewModel plot, SeriesGroupProxy seriesGroup );
        SeriesOptionsViewModel CreateSeriesOptions(SeriesViewModel series);
        SeriesGroupOptionsViewModel CreateSeriesGroupOptions( SeriesGroupProxy seriesGroup );
    }
}
