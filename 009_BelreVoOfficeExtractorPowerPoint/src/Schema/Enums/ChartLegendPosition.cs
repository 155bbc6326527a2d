namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// Legend position; default numbering starting at 0, with Unknown as the fallback.
  /// </summary>
  public enum ChartLegendPosition
  {
    Bottom,     // xlLegendPositionBottom
    Corner,     // xlLegendPositionCorner
    Custom,     // xlLegendPositionCustom  (used by VBA serializer)
    Left,       // xlLegendPositionLeft
    Right,      // xlLegendPositionRight
    Top,        // xlLegendPositionTop
    Unknown
  }
}
