namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// Chart.DisplayBlanksAs (XlDisplayBlanksAs).
  /// </summary>
  public enum DisplayBlanksAs
  {
    /// <summary>
    /// Default numbering starting at 0, so values are not tied to XlDisplayBlanksAs numbers.
    /// </summary>
    NotPlotted,     // xlNotPlotted
    Zero,           // xlZero
    Interpolated,   // xlInterpolated
    Unknown
  }
}
