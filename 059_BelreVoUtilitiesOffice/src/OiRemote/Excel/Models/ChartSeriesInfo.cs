using BelreVo.Utilities.Office.OiRemote.Charting;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
  /// <summary>
  /// Describes a chart series in JSON format.
  /// </summary>
  public class ChartSeriesInfo
  {
    /// <summary>
    /// Delete the series when processing.
    /// </summary>
    public const string DeleteAction = "delete";

    /// <summary>
    /// The one-based index of the series.
    /// </summary>
    [JsonProperty("index")]
    public int Index { get; set; }
    /// <summary>
    /// The corrective action to take on this chart series.
    /// </summary>
    [JsonProperty("action")]
    public string Action { get; set; }
    /// <summary>
    /// The name of the series.
    /// </summary>
    [JsonProperty("name")]
    public string Name { get; set; }
    /// <summary>
    /// The category axis formula for the series.
    /// </summary>
    [JsonProperty("categories")]
    public string Categories { get; set; }
    /// <summary>
    /// The value axis formula for the series.
    /// </summary>
    [JsonProperty("values")]
    public string Values { get; set; }
    /// <summary>
    /// The series' value axis values as a JSON string.
    /// </summary>
    [JsonProperty("yValues")]
    public string YValues { get; set; }
    /// <summary>
    /// The series' category axis values as a JSON string.
    /// </summary>
    [JsonProperty("xValues")]
    public string XValues { get; set; }
    /// <summary>
    /// The bubble size formula for the series.
    /// </summary>
    [JsonProperty("bubbleSizes")]
    public string BubbleSizes { get; set; }
    /// <summary>
    /// The extended chart type of the series.
    /// </summary>
    [JsonProperty("chartType")]
    [JsonConverter(typeof(StringEnumConverter))]
    public ExtendedXlChartType? ChartType { get; set; }
    /// <summary>
    /// The axis group for the series.
    /// </summary>
    [JsonProperty("axisGroup")]
    [JsonConverter(typeof(StringEnumConverter))]
    public XlAxisGroup? AxisGroup { get; set; }
    /// <summary>
    /// The smoothing setting for the series.
    /// </summary>
    [JsonProperty("smooth")]
    public bool? Smooth { get; set; }
    /// <summary>
    /// The explosion distance for a pie chart.
    /// </summary>
    [JsonProperty("explosion")]
    public int? Explosion { get; set; }
    /// <summary>
    /// The plot order of the series.
    /// </summary>
    [JsonProperty("plotOrder")]
    public int? PlotOrder { get; set; }
    /// <summary>
    /// The invert if negative flag for bar and column charts.
    /// </summary>
    [JsonProperty("invertIfNegative")]
    public bool? InvertIfNegative { get; set; }
    /// <summary>
    /// The fill of the series.
    /// </summary>
    [JsonProperty("fill")]
    public ChartFillInfo Fill { get; set; }
    /// <summary>
    /// The line of the series.
    /// </summary>
    [JsonProperty("line")]
    public ChartLineInfo Line { get; set; }
    /// <summary>
    /// The marker of the series.
    /// </summary>
    [JsonProperty("marker")]
    public ChartMarkerInfo Marker { get; set; }
    /// <summary>
    /// The data label visibility flag.
    /// </summary>
    [JsonProperty("hasDataLabels")]
    public bool? HasDataLabels { get; set; }
    /// <summary>
    /// The data labels info.
    /// </summary>
    [JsonProperty("dataLabels")]
    public ChartDataLabelsInfo DataLabels { get; set; }
    /// <summary>
    /// Flag to indicate if the pie chart show leader lines.
    /// </summary>
    [JsonProperty("hasLeaderLines")]
    public bool? HasLeaderLines { get; set; }
    /// <summary>
    /// The pie chart leader lines info.
    /// </summary>
    [JsonProperty("leaderLines")]
    public ChartLineInfo LeaderLines { get; set; }
    /// <summary>
    /// The point properties.
    /// </summary>
    [JsonProperty("points")]
    public List<ChartPointInfo> Points { get; set; }

    /// <summary>
    /// Default constructor.
    /// </summary>
    public ChartSeriesInfo() { }

    /// <summary>
    /// Copy constructor.
    /// </summary>
    /// <param name="series">The series to copy.</param>
    /// <param name="index">The index of the series.</param>
    /// <param name="detail">The chart detail level.</param>
    public ChartSeriesInfo(dynamic series, int index,
      ChartDetailLevel detail = ChartDetailLevel.Summary)
    {
      // Index is one-based, matching the Excel collection index.
      Index = index;
      Name = series.Name;

      // Basic Properties
      ChartStyleReader.TryRead(() => series.ChartType,
        v => ChartType = ExtendedXlChartTypeExtensions.FromPia(v));
      if (series is Series)
      {
        // The SERIES arguments are read positionally: 0 is the name, 1 the categories, 2 the
        // values, 3 the plot order and 4 the bubble sizes.
        var args = ParseSeriesArgs(series.Formula);
        // Fewer than three arguments means the formula did not parse or is incomplete, so
        // Categories and Values stay null.
        if (args.Length >= 3)
        {
          var categories = string.IsNullOrEmpty(args[1]) ? null : args[1];
          // For scatter and bubble series the second argument holds X values rather than
          // categories, so Categories is left null for them.
          if (!IsScatterOrBubble(ChartType))
          {
            Categories = categories;
          }
          Values = string.IsNullOrEmpty(args[2]) ? null : args[2];
        }
        // Bubble sizes are only taken when the formula has a fifth argument; otherwise BubbleSizes
        // stays null.
        if (IsBubble(ChartType) && args.Length >= 5)
        {
          BubbleSizes = string.IsNullOrEmpty(args[4]) ? null : args[4];
        }
      }
      else if (series is MarshalByRefObject && IsBubble(ChartType))
      {
        ChartStyleReader.TryRead(() => series.BubbleSizes, v =>
          BubbleSizes = v);
      }
      // XValues and Values come back as COM arrays and are stored as JSON text; a null property
      // leaves the field null.
      ChartStyleReader.TryRead(() => ToJsonArray((object)series.XValues), v => XValues = v);
      ChartStyleReader.TryRead(() => ToJsonArray((object)series.Values), v => YValues = v);
      // At any level other than Full, only the identity, ranges and values are captured, and all
      // styling fields stay null.
      if (detail != ChartDetailLevel.Full)
      {
        return;
      }

      // Extended Properties
      ChartStyleReader.TryRead(() => (XlAxisGroup)series.AxisGroup, v => AxisGroup = v);
      ChartStyleReader.TryRead(() => series.PlotOrder, v => PlotOrder = v);
      // Smooth is only read for line and scatter types, since other types have no smoothing
      // setting.
      if (IsLine(ChartType) || IsScatter(ChartType))
      {
        ChartStyleReader.TryRead(() => series.Smooth, v => Smooth = v);
      }
      // Explosion is only meaningful for pie and doughnut types, so it is read just for those.
      if (IsPie(ChartType))
      {
        ChartStyleReader.TryRead(() => series.Explosion, v => Explosion = v);
      }
      ChartStyleReader.TryRead(() => series.InvertIfNegative, v =>
        InvertIfNegative = v);
      ChartStyleReader.TryRead(() => series.HasDataLabels, v => HasDataLabels = v);
      ChartStyleReader.TryRead(() => series.HasLeaderLines, v => HasLeaderLines = v);

      // Sub-Objects
      ChartStyleReader.TryRead(() => ChartStyleReader.ReadFill(series.Format.Fill),
        v => Fill = v);
      ChartStyleReader.TryRead(() => ChartStyleReader.ReadLine(series.Format.Line),
        v => Line = v);
      // Leader lines are only read when the series reports having them; otherwise LeaderLines is
      // set to null.
      ChartStyleReader.TryRead(() =>
        series.HasLeaderLines ? ChartStyleReader.ReadLine(series.LeaderLines.Format.Line) : null,
        v => LeaderLines = v);
      ChartStyleReader.TryRead(() =>
      {
        var m = new ChartMarkerInfo();
        ChartStyleReader.TryRead(() => (XlMarkerStyle)series.MarkerStyle, v =>
          m.Style = v);
        ChartStyleReader.TryRead(() => series.MarkerSize, v => m.Size = v);
        // Marker colours are read only for types that draw markers; for other types the marker
        // keeps just its style and size.
        if (IsLine(ChartType) || IsScatter(ChartType) || IsRadar(ChartType))
        {
          ChartStyleReader.TryRead(() =>
            ChartStyleReader.OleColorToHex(series.MarkerBackgroundColor), v =>
          {
            // A null colour from the conversion leaves the marker fill unset rather than recording
            // an invisible one.
            if (v != null)
            {
              m.Fill = new ChartFillInfo
              {
                IsVisible = true,
                ColorRgb = v
              };
            }
          });
          ChartStyleReader.TryRead(() =>
            ChartStyleReader.OleColorToHex(series.MarkerForegroundColor), v =>
          {
            if (v != null)
            {
              m.Line = new ChartLineInfo
              {
                IsVisible = true,
                ColorRgb = v
              };
            }
          });
        }
        return m;
      }, v => Marker = v);

      // Data Labels
      ChartStyleReader.TryRead(() =>
      {
        // DataLabels is a method on the COM series, so it is only called when labels exist;
        // otherwise the result is null.
        if (series.HasDataLabels)
        {
          return ChartStyleReader.ReadDataLabels(series.DataLabels());
        }
        return null;
      }, v => DataLabels = v);

      // Points
      try
      {
        var pts = new List<ChartPointInfo>();
        // Point indices here are zero-based and count every point, including skipped ones, so they
        // match the positions in the Points collection.
        int i = 0;
        var isPieSeries = IsPie(ChartType);
        foreach (var point in series.Points())
        {
          var p = new ChartPointInfo
          {
            Index = i++
          };
          ChartStyleReader.TryRead(() => point.HasDataLabel, v =>
            p.HasDataLabel = v);
          // For non-pie series only points with their own data label are kept, to keep the output
          // small; pie points are always kept because each slice can carry its own explosion and
          // fill.
          if (!isPieSeries && p.HasDataLabel != true)
          {
            continue;
          }
          if (isPieSeries)
          {
            ChartStyleReader.TryRead(() => point.Explosion, v => p.Explosion = v);
          }
          ChartStyleReader.TryRead(() => ChartStyleReader.ReadFill(point.Format.Fill),
            v => p.Fill = v);
          ChartStyleReader.TryRead(() => ChartStyleReader.ReadLine(point.Format.Line),
            v => p.Line = v);
          if (p.HasDataLabel == true)
          {
            ChartStyleReader.TryRead(() =>
              ChartStyleReader.ReadDataLabels(point.DataLabel), v => p.DataLabel = v);
          }
          pts.Add(p);
        }
        // Points is left null rather than set to an empty list when no point qualifies.
        if (pts.Count > 0)
        {
          Points = pts;
        }
      }
      catch (Exception ex)
      {
        OfficeLogger.Error("Failed to read points for series:", ex);
      }
    }


    /// <summary>
    /// Determine if this is a bubble chart type.
    /// </summary>
    /// <param name="t">The extended chart type.</param>
    /// <returns>True for either bubble chart type.</returns>
    private static bool IsBubble(ExtendedXlChartType? t) =>
      t == ExtendedXlChartType.xlBubble || t == ExtendedXlChartType.xlBubble3DEffect;

    /// <summary>
    /// Determine if this is a scatter or bubble chart type.
    /// </summary>
    /// <param name="t">The extended chart type.</param>
    /// <returns>True for any of the scatter or bubble chart types.</returns>
    private static bool IsScatterOrBubble(ExtendedXlChartType? t) =>
      IsBubble(t) || IsScatter(t);

    /// <summary>
    /// Determine if this is a pie chart type.
    /// </summary>
    /// <param name="t">The extended chart type.</param>
    /// <returns>True for any of the pie chart types.</returns>
    private static bool IsPie(ExtendedXlChartType? t)
    {
      switch (t)
      {
        case ExtendedXlChartType.xlPie:
        case ExtendedXlChartType.xlPieExploded:
        case ExtendedXlChartType.xlPieOfPie:
        case ExtendedXlChartType.xlBarOfPie:
        case ExtendedXlChartType.xlPie3DEffect:
        case ExtendedXlChartType.xlPieExploded3DEffect:
        case ExtendedXlChartType.xlDoughnut:
        case ExtendedXlChartType.xlDoughnutExploded:
        case ExtendedXlChartType.xl3DPie:
        case ExtendedXlChartType.xl3DPieExploded:
          return true;
        default:
          return false;
      }
    }

    /// <summary>
    /// Determine if this is a line chart type.
    /// </summary>
    /// <param name="t">The extended chart type.</param>
    /// <returns>True for any of the line chart types.</returns>
    private static bool IsLine(ExtendedXlChartType? t)
    {
      switch (t)
      {
        case ExtendedXlChartType.xlLine:
        case ExtendedXlChartType.xlLineMarkers:
        case ExtendedXlChartType.xl3DLine:
        case ExtendedXlChartType.xlLineMarkersStacked:
        case ExtendedXlChartType.xlLineStacked:
        case ExtendedXlChartType.xlLineMarkersStacked100:
        case ExtendedXlChartType.xlLineStacked100:
        case ExtendedXlChartType.xlLine3DEffect:
        case ExtendedXlChartType.xlLineStacked3DEffect:
        case ExtendedXlChartType.xlLineStacked1003DEffect:
          return true;
        default:
          return false;
      }
    }

    /// <summary>
    /// Determine if this is a scatter chart type.
    /// </summary>
    /// <param name="t">The extended chart type.</param>
    /// <returns>True for any of the scatter chart types.</returns>
    private static bool IsScatter(ExtendedXlChartType? t)
    {
      switch (t)
      {
        case ExtendedXlChartType.xlXYScatter:
        case ExtendedXlChartType.xlXYScatterLines:
        case ExtendedXlChartType.xlXYScatterLinesNoMarkers:
        case ExtendedXlChartType.xlXYScatterSmooth:
        case ExtendedXlChartType.xlXYScatterSmoothNoMarkers:
        case ExtendedXlChartType.xlXYScatterEx:
          return true;
      }
      return false;
    }

    /// <summary>
    /// Determine if this is a radar chart type.
    /// </summary>
    /// <param name="t">The extended chart type.</param>
    /// <returns>True for any of the three radar chart types.</returns>
    private static bool IsRadar(ExtendedXlChartType? t)
    {
      switch (t)
      {
        case ExtendedXlChartType.xlRadar:
        case ExtendedXlChartType.xlRadarFilled:
        case ExtendedXlChartType.xlRadarMarkers:
          return true;
      }
      return false;
    }

    /// <summary>
    /// Serializes an array as a JSON string.
    /// </summary>
    /// <param name="comValue">The COM array.</param>
    /// <returns>A JSON string.</returns>
    private static string ToJsonArray(object comValue)
    {
      if (comValue == null)
      {
        return null;
      }
      // The cast throws if the COM value is not an array; callers wrap this in TryRead so the
      // field simply stays unset.
      return JsonConvert.SerializeObject((Array)comValue);
    }

    /// <summary>
    /// Parses the SERIES formula arguments.
    /// </summary>
    /// <param name="formula">The SERIES formula.</param>
    /// <returns>A list of arguments from within the SERIES function.</returns>
    private static string[] ParseSeriesArgs(string formula)
    {
      // The pattern needs the formula to start with "=SERIES(" and end with ")"; anything else
      // yields an empty array, which callers treat as "no ranges". The 500 ms timeout bounds
      // matching on very long formulas and throws RegexMatchTimeoutException if exceeded.
      var m = Regex.Match(formula,
        @"^=SERIES\((.+)\)\s*$", RegexOptions.None, TimeSpan.FromMilliseconds(500));
      if (!m.Success)
      {
        return Array.Empty<string>();
      }
      string str = m.Groups[1].Value;
      var args = new List<string>();
      var current = new StringBuilder();
      // Commas inside an array constant such as {1,2,3} belong to one argument, so splitting only
      // happens at brace depth zero. For "Sheet1!$A$1,{1,2},Sheet1!$B$1" this gives three
      // arguments, not four.
      int braces = 0;
      // Quotes are not tracked, so a comma inside a quoted sheet or series name is treated as a
      // separator and shifts later arguments.
      foreach (char c in str)
      {
        if (c == '{')
        {
          ++braces;
        }
        else if (c == '}')
        {
          --braces;
        }
        else if (c == ',' && braces == 0)
        {
          args.Add(current.ToString().Trim());
          current.Clear();
          continue;
        }
        current.Append(c);
      }
      // The final argument has no trailing comma, so it is added after the loop; an empty body
      // still produces one empty argument.
      args.Add(current.ToString().Trim());
      return args.ToArray();
    }
  }
}
