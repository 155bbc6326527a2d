using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator
{
  /// <summary>
  ///    On attach/load of an SYVAREL chart, this class extracts the data into the chart framework.
  /// </summary>
  public class ApplicationContentPopulator
  {
    private static readonly ILog Log = LogManager.GetLogger(typeof(ApplicationContentPopulator));

    private readonly ApplicationContent _syvarelContent;
    private readonly ICS_Chart _currentChart;
    private readonly IServiceProvider _services;

    private ApplicationContentPopulator(ICS_Chart chart, IServiceProvider services, ApplicationContent syvarel)
    {
      Contract.Requires(chart != null, "chart != null");
      Contract.Requires(services != null, "services != null");
      Contract.Requires(syvarel != null, "syvarel != null");
      
      _syvarelContent = syvarel;
      _currentChart = chart;
      _services = services;
    }

    /// <summary>
    ///    Populates a given chart with a given SYVAREL of <see cref="BaseChartContent"/>.
    /// </summary>
    /// <param name="chart">The chart receiving an SYVAREL definition.</param>
    /// <param name="services">The service provider.</param>
    /// <param name="syvarel">The SYVAREL content to be injected into the chart.</param>
    public static void PopulatetWithContent(ICS_Chart chart, IServiceProvider services, ApplicationContent syvarel)
    {
      Contract.Requires(chart != null, "chart != null");
      Contract.Requires(services != null, "services != null");
      Contract.Requires(syvarel != null, "syvarel != null");
      
      var p = new ApplicationContentPopulator(chart, services, syvarel);
      p.PopulatChart();
    }

    /// <summary>
    /// Picks the populator by chart type and runs it. Any failure is logged and rethrown wrapped in
    /// an SyvarelException.
    /// </summary>
    private void PopulatChart()
    {
      try
      {
        var chartContent = _syvarelContent.ChartContent;

        BaseChartContentPopulator chartContentPopulator;
        switch (chartContent.ChartType)
        {
          // These four types share one populator, and ChartContentGenerator groups them the same
          // way on export, so keep the two switches in step.
          case ChartType.HISTORICAL:
          case ChartType.ECONOMIC_ANALYSIS:
          case ChartType.PRICE:
          case ChartType.VALUATION:
            chartContentPopulator = new HistoricalChartContentPopulator(_currentChart, _services, chartContent);
            break;
          case ChartType.SPREAD:
            chartContentPopulator = new SpreadChartContentPopulator(_currentChart, _services, chartContent);
            break;
          case ChartType.YIELD_CURVE:
            chartContentPopulator = new YieldCurveChartContentPopulator(_currentChart, _services, chartContent);
            break;
          default:
            throw new SyvarelException($"Unknown chart type {chartContent.ChartType.GetDescription()}");
        }

        chartContentPopulator.PopulateChartContent();
      }
      catch (Exception ex)
      {
        // The helper rethrows, so an exception skips the chart update below.
        Log.LogExceptionAndRethrow("Could not populate SYVAREL directive", ex, (s, exception) => new SyvarelException(s, exception));
      }

      // The update runs only after population has succeeded.
      _currentChart.Update();
    }
  }
}
