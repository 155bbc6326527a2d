namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// Defines the axis type of a chart (XML value).
  /// </summary>
  public enum ChartAxisType
  {
    /// <summary>
    /// Default numbering starting at 0, so values are not tied to XlAxisType numbers.
    /// </summary>
    Category,          // XlAxisType.xlCategory
    Value,             // XlAxisType.xlValue
    SeriesAxis,        // XlAxisType.xlSeriesAxis (3D)
    Unknown
  }
}
