namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// Specifies the way of scaling and dividing a chart into categories (XML value).
  /// </summary>
  public enum ChartCategoryType
  {
    /// <summary>
    /// Default numbering starting at 0, so values are not tied to XlCategoryType numbers.
    /// </summary>
    AutomaticScale,    // XlCategoryType.xlAutomaticScale
    CategoryScale,     // XlCategoryType.xlCategoryScale
    TimeScale,         // XlCategoryType.xlTimeScale
    Unknown
  }
}
