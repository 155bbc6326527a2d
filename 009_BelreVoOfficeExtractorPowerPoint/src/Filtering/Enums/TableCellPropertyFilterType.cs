namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines filter types for Table Cell properties.
  /// </summary>
  public enum TableCellPropertyFilterType
  {
    /// <summary>Filters out borders of a cell.</summary>
    Borders,

    /// <summary>Filters out the cell shape format and properties.</summary>
    Shape
  }
}
