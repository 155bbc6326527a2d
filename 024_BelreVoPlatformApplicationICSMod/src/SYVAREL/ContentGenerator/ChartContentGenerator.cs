using System;
using System.Diagnostics.Contracts;
using System.Globalization;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
  /// <summary>
  /// On export of an SYVAREL chart, this class extracts the SYVAREL definition using the passed in FDT state.
  /// </summary>
  public static class ChartContentGenerator
  {
    private const string HistoricalType = "HISTORICAL";
    private const string EconomicAnalysisType = "ECONOMIC_ANALYSIS";
    private const string PriceType = "PRICE";
    private const string SpreadType = "SPREAD";
    private const string YieldCurveType = "YIELD_CURVE";
    private const string ValuationType = "VALUATION";

    private const string ChartTypeKey = "CHARTTYPE";
    
    /// <summary>
    ///    Extracts a <see cref="BaseChartContent"/> from a given <see cref="IApplicationState"/>
    /// </summary>
    /// <param name="state">FDT application state that contains state information used to generate content</param>
    /// <param name="chartType">The chart type to create content for. If chart type is not specified then chart type will be extracted from the <see cref="IApplicationState"/></param>
    /// <returns><see cref="BaseChartContent"/> extracted from the state object.</returns>
    public static BaseChartContent ExtractChartContent(IApplicationState state, ChartType chartType = ChartType.UNKNOWN)
    {
      Contract.Requires(state != null, "state != null");

      if (chartType == ChartType.UNKNOWN)
      {
        chartType = ExtractChartType(state);
      }

      BaseChartContentGenerator chartContentGenerator;
      switch (chartType)
      {
        // Must stay in step with the switch in ApplicationContentPopulator, so that exported
        // content can be populated again.
        case ChartType.HISTORICAL:
        case ChartType.PRICE:
        case ChartType.VALUATION:
        case ChartType.ECONOMIC_ANALYSIS:
          chartContentGenerator = new HistoricalChartContentGenerator(state);
          break;
        case ChartType.SPREAD:
          chartContentGenerator = new SpreadChartContentGenerator(state);
          break;
        case ChartType.YIELD_CURVE:
          chartContentGenerator = new YieldCurveChartContentGenerator(state);
          break;
        default:
          throw new ArgumentException("Unknown chart type");
      }
      
      var chartContent = chartContentGenerator.ExtractChartContent(chartType);

      return chartContent;
    }

    /// <summary>
    /// A missing CHARTTYPE entry means Historical. A present but unknown value throws rather than
    /// falling back.
    /// </summary>
    private static ChartType ExtractChartType(IApplicationState state)
    {
      Contract.Requires(state != null, "state != null");

      var chartType = ChartType.HISTORICAL;
      string chartTypeString;
      if (!state.Read(ChartTypeKey, out chartTypeString))
      {
        chartTypeString = HistoricalType;
      }

      // Matching ignores case because the value is upper-cased invariantly, so "price" maps to
      // Price.
      chartTypeString = chartTypeString.ToUpper(CultureInfo.InvariantCulture);
      switch (chartTypeString)
      {
        case HistoricalType:
          chartType = ChartType.HISTORICAL;
          break;
        case EconomicAnalysisType:
          chartType = ChartType.ECONOMIC_ANALYSIS;
          break;
        case PriceType:
          chartType = ChartType.PRICE;
          break;
        case ValuationType:
          chartType = ChartType.VALUATION;
          break;
        case SpreadType:
          chartType = ChartType.SPREAD;
          break;
        case YieldCurveType:
          chartType = ChartType.YIELD_CURVE;
          break;
        default:
          throw new ArgumentException($"Unknown chart type {chartTypeString}");
      }
      
      return chartType;
    }
  }
}
