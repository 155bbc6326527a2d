namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines filter types for Custom Layout properties (subset of design properties).
  /// </summary>
  public enum CustomLayoutPropertyFilterType
  {
    /// <summary>Filters out background of custom layouts.</summary>
    Background,

    /// <summary>Filters out headers/footers of custom layouts.</summary>
    HeadersFooters,

    /// <summary>Filters out shapes of custom layouts.</summary>
    Shapes
  }
}
