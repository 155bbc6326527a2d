namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines filter types for Table properties.
  /// </summary>
  public enum TablePropertyFilterType
  {
    /// <summary>Filters out table background fill.</summary>
    Background,

    /// <summary>Filters out cell-specific properties such as borders and shape options.</summary>
    Cell
  }
}
