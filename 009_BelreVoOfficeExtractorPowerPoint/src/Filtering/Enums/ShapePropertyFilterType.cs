namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines the Shape properties that can be filtered.
  /// </summary>
  public enum ShapePropertyFilterType
  {
    /// <summary>Filters out the text frame.</summary>
    TextFrame,

    /// <summary>Filters out shape fill formatting.</summary>
    Fill,

    /// <summary>Filters out shape border formatting, including beginning and ending shape styles, and arrows.</summary>
    Border,

    /// <summary>Filters out tags.</summary>
    Tags,

    /// <summary>Filters out glow formatting.</summary>
    Glow,

    /// <summary>Filters out reflection formatting.</summary>
    Reflection,

    /// <summary>Filters out shadow formatting.</summary>
    Shadow,

    /// <summary>Filters out soft edge formatting.</summary>
    SoftEdge,

    /// <summary>Filters out callout formatting.</summary>
    Callout,

    /// <summary>Filters out text effect formatting.</summary>
    TextEffectFormat,

    /// <summary>Filters out picture format, including crop, brightness, contrast and color transformations.</summary>
    PictureFormat,

    /// <summary>Filters out chart extraction from a shape.</summary>
    Chart,

    /// <summary>Filters out connector format.</summary>
    ConnectorFormat,

    /// <summary>Filters out placeholder format formatting, including any position and text extraction.</summary>
    PlaceholderFormat,

    /// <summary>Filters out table cell extraction from a shape.</summary>
    Table
  }
}
