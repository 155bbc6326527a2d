namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// Identifies whether the axis is in the primary or secondary group.
  /// </summary>
  public enum ChartAxisGroup
  {
    /// <summary>
    /// Default numbering starting at 0; Unknown is the fallback when the group cannot be
    /// determined.
    /// </summary>
    Primary,
    Secondary,
    Unknown
  }
}
