/*
 * Builds yield curve chart content from the application state by reading the curve list, creating
 * the chart and then filling in optional spread-plot settings and identifiers. The optional steps
 * run in a fixed order: the spread flag and identifiers are read first, because choosing the
 * spread mode depends on both, and the spread parameter in turn depends on the chosen mode.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
  /// <summary>
  /// YieldCurve Chart content generator
  /// </summary>
  internal class YieldCurveChartContentGenerator : BaseChartContentGenerator
  {
    internal YieldCurveChartContentGenerator(IApplicationState state) : base(state)
    {
    }

    /// <summary>
    /// State keys read by this generator; the identifier, portfolio and graph-all keys come from
    /// the base class.
    /// </summary>
    private const string CurvesKey = "CURVES";
    private const string EnableSpreadPlotKey = "SPREAD_PLOT";
    private const string SpreadModeKey = "SPREAD_MODE";
    private const string SpreadModeParameterKey = "SPREAD_MODE_PARAMETER";

    /// <summary>
    /// Generates the chart content for YieldCurve chart
    /// </summary>
    /// <param name="type"> YieldCurve Type</param>
    /// <returns>Generated chart content</returns>
    protected override BaseChartContent GenerateChartContent(ChartType type)
    {
      IEnumerable<string> curves = this.ExtractCurves();
      YieldCurveChartContent chart = new YieldCurveChartContent(type, curves);
      this.AddOptionalContent(chart);

      return chart;
    }

    private IEnumerable<string> ExtractCurves()
    {
      string curveString;
      // When the CURVES key is absent the chart gets an empty sequence rather than null.
      if (State.Read(CurvesKey, out curveString))
      {
        return ContentGeneratorHelpers.ParseList(curveString);
      }

      return Enumerable.Empty<string>();
    }

    private void AddOptionalContent(YieldCurveChartContent chart)
    {
      bool isSpreadPlotEnabled;
      // The chart's spread flag is assigned only when the key could be read, so the later HasValue
      // check tells whether it was supplied.
      if (this.TryExtractIsSpreadPlotEnabled(out isSpreadPlotEnabled))
      {
        chart.IsSpreadPlotEnabled = isSpreadPlotEnabled;
      }

      // The cast assumes the chart's identifiers are YieldCurveChartIdentifier; any other type
      // throws InvalidCastException.
      YieldCurveChartIdentifier ids = (YieldCurveChartIdentifier)chart.Identifiers;

      // Must run before the spread mode step, which reads IsGraphAllMode from these identifiers.
      this.ExtractIdentifiers(ids);

      if (chart.IsSpreadPlotEnabled.HasValue)
      {
        YieldCurveSpreadMode spreadMode;
        // A missing graph-all value counts as false here.
        if (this.TryExtractSpreadMode(chart.IsSpreadPlotEnabled.Value, ids.IsGraphAllMode.GetValueOrDefault(), out spreadMode))
        {
          chart.YieldCurveSpreadMode = spreadMode;
        }

        int parameter;
        if (chart.YieldCurveSpreadMode.HasValue && TryExtractSpreadModeParameter(chart.IsSpreadPlotEnabled.Value, chart.YieldCurveSpreadMode.Value, out parameter))
        {
          chart.SpreadModeParameter = parameter;
        }
      }
    }

    /// <summary>
    /// Tries to extract whether a spread should be plotted
    /// </summary>
    /// <param name="enabled"></param>
    /// <returns>True if extraction succeeds, else false</returns>
    private bool TryExtractIsSpreadPlotEnabled(out bool enabled)
    {
      return ContentGeneratorHelpers.TryExtractBooleanProperty(this.State, EnableSpreadPlotKey, out enabled);
    }

    private void ExtractIdentifiers(YieldCurveChartIdentifier ids)
    {
      string currentIdentifier;
      // An explicit identifier list wins; the active portfolio is read only when it is absent,
      // with its entries cast to string and passed through TrimDownInvalidSymbols.
      if (State.Read(IdentifierKey, out currentIdentifier))
      {
        ids.PrimaryTickers = ContentGeneratorHelpers.ParseList(currentIdentifier);
      }
      else
      {
        object[] portfolioIds;
        if (State.Read(ActivePortfolioKey, out portfolioIds))
        {
          ids.PrimaryTickers = SymbolServiceBase.TrimDownInvalidSymbols(portfolioIds.Select(obj => (string)obj));
        }
      }

      bool isGraphAll;
      if (ContentGeneratorHelpers.TryExtractBooleanProperty(State, GraphAllModeKey, out isGraphAll))
      {
        ids.IsGraphAllMode = isGraphAll;
      }
    }

    private bool TryExtractSpreadMode(bool isSpreadEnabled, bool isGraphAll, out YieldCurveSpreadMode spreadMode)
    {
      // Assigned up front because an out parameter must be set on every path, including those that
      // return false.
      spreadMode = YieldCurveSpreadMode.FromEarliest;

      // Enabled with graph-all forces FromEarliest and returns true; enabled without graph-all
      // parses SPREAD_MODE case-insensitively, throws on an unknown name and returns false if the
      // key is absent; disabled always returns false.
      if (isSpreadEnabled)
      {
        if (!isGraphAll)
        {
          string modeString;
          if (State.Read(SpreadModeKey, out modeString))
          {
            if (!Enum.TryParse(modeString, true, out spreadMode))
            {
              throw new ArgumentException(string.Format("{0} {1} is incorrect.", SpreadModeKey, modeString));
            }

            return true;
          }
        }
        else
        {
          spreadMode = YieldCurveSpreadMode.FromEarliest;
          return true;
        }
      }

      return false;
    }

    private bool TryExtractSpreadModeParameter(bool isSpreadEnabled, YieldCurveSpreadMode spreadMode, out int parameter)
    {
      // Stays -1 when not read; only BaseCurve mode looks for a parameter.
      parameter = -1;
      if (isSpreadEnabled && spreadMode == YieldCurveSpreadMode.BaseCurve && ContentGeneratorHelpers.TryExtractIntegerProperty(this.State, SpreadModeParameterKey, out parameter))
      {
        return true;
      }
      return false;
    }
  }
}
