/*
 * Builds the shared part of a chart definition read from the application state when a chart is
 * exported. ExtractChartContent has the subclass build the type-specific content first, then lays
 * optional attributes, primary Y axis, stats display and variables over it. Every value comes from
 * State.Read under a fixed key. A missing key leaves the content as the subclass built it, but a
 * present and malformed value throws ArgumentException. The date range and frequency readers are
 * protected so that subclasses can call them from GenerateChartContent.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
  internal abstract class BaseChartContentGenerator
  {
    protected readonly IApplicationState State;

    // Optionals
    private const string AttributesKey = "ATTRIBUTES";
    private const string PrimaryYAxisKey = "PRIMARYYAXIS";
    private const string StatsTypeKey = "STATS";
    private const string StatsPositionKey = "STATS_POS";
    private const string VariablesKey = "VARIABLES";

    // Optionals for everything but Yield Curve
    private const string DateRangeKey = "DATE_RANGE";
    private const string FrequencyKey = "FRQ";

    // Common
    protected const string IdentifierKey = "IDENTIFIER";
    protected const string ActivePortfolioKey = "ACTIVEPORTFOLIO";
    protected const string ComparisonKey = "COMP_ID";
    protected const string GraphAllModeKey = "ID_SYNC_MODE";
    
    protected BaseChartContentGenerator(IApplicationState state)
    {
      Contract.Requires(state != null, "state != null");

      State = state;
    }

    /// <summary>
    /// The optional values are applied after GenerateChartContent, so they overwrite anything the
    /// subclass put into the same properties.
    /// </summary>
    public BaseChartContent ExtractChartContent(ChartType chartType)
    {
      var chartContent = GenerateChartContent(chartType);
      AddOptionalContent(chartContent);

      return chartContent;
    }
    
    protected abstract BaseChartContent GenerateChartContent(ChartType chartType);

    private void AddOptionalContent(BaseChartContent chartContent)
    {
      Contract.Requires(chartContent != null, "chartContent != null");

      string fdtAttributes;
      if (State.Read(AttributesKey, out fdtAttributes))
      {
        var atts = ContentGeneratorHelpers.ParseKeyValuePairs(fdtAttributes,
          "Attributes of 'Chart' are incorrectly formatted.");
        chartContent.Attributes = atts;
      }

      YAxisPosition pya;
      if (TryExtractPrimaryYAxis(out pya))
      {
        chartContent.PrimaryYAxis = pya;
      }

      StatsDisplayType statsType;
      if (TryExtractStatsDisplayType(out statsType))
      {
        chartContent.StatsDisplayType = statsType;
        LabelPosition pos;
        // STATS_POS is read only when the stats type is AllSeries. For any other type it is
        // ignored, even if it is malformed.
        if (chartContent.StatsDisplayType == StatsDisplayType.AllSeries && TryExtractStatsDisplayPosition(out pos))
        {
          chartContent.LabelPosition = pos;
        }
      }

      Dictionary<string, string> variables;
      if (TryExtractVariableList(out variables))
      {
        chartContent.SetVariables(variables);
      }
    }

    private bool TryExtractPrimaryYAxis(out YAxisPosition pya)
    {
      // Left is only a placeholder for the out value; callers use it only when the method returns
      // true.
      pya = YAxisPosition.Left;

      string pyaString;
      if (State.Read(PrimaryYAxisKey, out pyaString))
      {
        if (!Enum.TryParse(pyaString, true, out pya))
        {
          throw new ArgumentException($"Primary Y Axis type '{pyaString}' cannot be found.");
        }
        // Enum.TryParse also accepts numeric text and any other member name, so this check narrows
        // the result to the two sides.
        if (pya != YAxisPosition.Right && pya != YAxisPosition.Left)
        {
          throw new ArgumentException("Primary Y Axis must be Left or Right.");
        }
        
        return true;
      }

      return false;
    }

    private bool TryExtractStatsDisplayType(out StatsDisplayType type)
    {
      type = StatsDisplayType.AllSeries;

      string stats;
      if (State.Read(StatsTypeKey, out stats))
      {
        // The text is upper-cased with the invariant culture before the alias lookup, so the
        // lookup and the error message both see the upper-case form.
        stats = stats.ToUpper(CultureInfo.InvariantCulture);
        Enum typeEnum;
        if (!EnumExtensionMethods.TryGetEnumFromTypeAlias(typeof(StatsDisplayType), stats, out typeEnum))
        {
          throw new ArgumentException($"{StatsTypeKey} '{stats}' cannot be found.");
        }

        type = (StatsDisplayType) typeEnum;
        
        return true;
      }

      return false;
    }

    private bool TryExtractStatsDisplayPosition(out LabelPosition pos)
    {
      pos = LabelPosition.Left;

      string posString;
      if (State.Read(StatsPositionKey, out posString))
      {
        if (!Enum.TryParse(posString, true, out pos))
        {
          throw new ArgumentException($"{StatsPositionKey} '{posString}' cannot be found.");
        }
        return true;
      }

      return false;
    }

    /// <summary>
    /// An empty dictionary is returned with false when VARIABLES is absent. Entries are added with
    /// Add, so a key that appears twice throws ArgumentException. That includes varSEF together
    /// with varSD or varED.
    /// </summary>
    private bool TryExtractVariableList(out Dictionary<string, string> vars)
    {
      vars = new Dictionary<string, string>();

      string variableString;
      if (State.Read(VariablesKey, out variableString))
      {
        var dict = ContentGeneratorHelpers.ParseKeyValuePairs(variableString,
          $"Variable list '{variableString}' is incorrectly formatted");
        foreach (var kv in dict)
        {
          // Start and end dates are converted from the unit-suffixed form, e.g. "02y" becomes
          // "0/0/02" and "100d" becomes "0/100/0".
          if (kv.Key == "varSD" || kv.Key == "varED")
          {
            var result = kv.Value;
            result = ContentGeneratorHelpers.SyvarelConvertTime(result);
            vars.Add(kv.Key, result);
          }
          else if (kv.Key == "varSEF")
          {
            // Commas survive ParseList, which splits only on '|'. So "06m,100d,W" yields varSD
            // "06/0/0", varED "0/100/0" and varFRQ "W", and the frequency part is not converted.
            var result = kv.Value.Split(',').ToList();
            if (result.Count != 3)
            {
              throw new ArgumentException($"Variable varSEF value {kv.Value} is incorrectly formatted");
            }
            result[0] = ContentGeneratorHelpers.SyvarelConvertTime(result[0]);
            result[1] = ContentGeneratorHelpers.SyvarelConvertTime(result[1]);

            vars.Add("varSD", result[0]);
            vars.Add("varED", result[1]);
            vars.Add("varFRQ", result[2]);
          }
          else
          {
            vars.Add(kv.Key, kv.Value);
          }
        }

        return true;
      }

      return false;
    }
    
    protected bool TryExtractStartEndDate(out ContextRelativeDate start, out ContextRelativeDate end)
    {
      start = null;
      end = null;

      string dateString;
      if (State.Read(DateRangeKey, out dateString))
      {
        // DATE_RANGE must split on '|' into exactly two parts, start then end. A single date or
        // three dates throw.
        var dates = ContentGeneratorHelpers.ParseList(dateString);
        if (dates.Count != 2)
        {
          throw new ArgumentException($"{DateRangeKey} {dateString} is incorrectly formatted.");
        }

        start = new ContextRelativeDate(dates[0]);
        end = new ContextRelativeDate(dates[1]);

        return true;
      }

      return false;
    }

    protected bool TryExtractFrequency(out FrequencySetting frequency)
    {
      frequency = null;

      string freq;
      if (State.Read(FrequencyKey, out freq))
      {
        frequency = FrequencySetting.GetOrCreate(freq);

        return true;
      }

      return false;
    }
  }
}
