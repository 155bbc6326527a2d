namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines filter types for Design properties.
  /// </summary>
  public enum DesignPropertyFilterType
  {
    /// <summary>Filters out font schema from a design.</summary>
    FontSchema,

    /// <summary>Filters out color schema from a design.</summary>
    ColorSchema,

    /// <summary>Filters out text styles from a design layout.</summary>
    TextStyles,

    /// <summary>Filters out any shapes on a slide master.</summary>
    MasterShapes,

    /// <summary>Filters out custom layouts from a design.</summary>
    CustomLayouts
  }
}
