/*
 * Applies yield-curve chart content to a YieldCurveChart when a chart is loaded. The constructor
 * requires both the chart and the content to be yield-curve types and keeps typed references to
 * them. The override first adds one series per curve date, then sets up the optional spread plot,
 * and finally applies graph-all mode. Nullable options that are null leave the chart's current
 * setting unchanged.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator
{
  internal class YieldCurveChartContentPopulator : BaseChartContentPopulator
  {
    private readonly YieldCurveChart _ycChart;
    private readonly YieldCurveChartContent _ycChartContent;

    public YieldCurveChartContentPopulator(ICS_Chart chart, IServiceProvider services, BaseChartContent chartContent) : base(chart, services, chartContent)
    {
      Contract.Requires(chart is YieldCurveChart, "chart is YieldCurveChart");
      Contract.Requires(chartContent is YieldCurveChartContent, "chartContent is YieldCurveChartContent");

      _ycChart = (YieldCurveChart) chart;
      _ycChartContent = (YieldCurveChartContent) chartContent;
    }

    protected override void PopulateChartTypeContent()
    {
      AddCurves(_ycChartContent.Curves);
      SetSpreadPlotOptions();
      // The cast throws InvalidCastException if the content's Identifiers is not a
      // YieldCurveChartIdentifier.
      SetIdentifierState((YieldCurveChartIdentifier) _ycChartContent.Identifiers);
    }
    
    private void AddCurves(IEnumerable<string> dates)
    {
      // All curves go into the first plot, and First throws if the chart has no plots. After each
      // AddSeriesGroup call, the code takes that plot's last series as the new one and gives it
      // the curve's date.
      var plot = _ycChart.Plots.First();

      foreach (var s in dates)
      {
        var d = new ContextRelativeDate(s);
        _ycChart.AddSeriesGroup("Yield Curve", plot.Name);
        plot.Series.Last().SetStartDate(d);
      }
    }

    private void SetSpreadPlotOptions()
    {
      // Null skips spread setup entirely, and false also does nothing; neither case removes a
      // spread plot that already exists.
      if (!_ycChartContent.IsSpreadPlotEnabled.HasValue) return;
      
      if (_ycChartContent.IsSpreadPlotEnabled.Value)
      {
        _ycChart.AddSpreadPlot();
        if (_ycChartContent.YieldCurveSpreadMode.HasValue)
        {
          // The spread mode is set on the first spread plot overlord, together with the content's
          // SpreadModeParameter.
          _ycChart.SpreadPlotOverlords.First().SpreadMode = SpreadMode.Create(_ycChartContent.YieldCurveSpreadMode.Value, _ycChartContent.SpreadModeParameter);
        }
      }
    }

    private void SetIdentifierState(YieldCurveChartIdentifier ids)
    {
      if (ids.IsGraphAllMode.HasValue)
      {
        _ycChart.SetIsGraphAllMode(ids.IsGraphAllMode.Value);
      }
    }
  }
}
