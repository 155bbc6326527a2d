namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// Describes how the axis scale is drawn (XML value).
  /// </summary>
  public enum ChartScaleType
  {
    /// <summary>
    /// Default numbering starting at 0, so values are not tied to XlScaleType numbers.
    /// </summary>
    Linear,        // XlScaleType.xlScaleLinear
    Logarithmic,   // XlScaleType.xlScaleLogarithmic
    Unknown
  }
}
