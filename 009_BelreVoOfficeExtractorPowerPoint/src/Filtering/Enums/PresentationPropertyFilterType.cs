namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines filter types for Presentation properties.
  /// </summary>
  public enum PresentationPropertyFilterType
  {
    /// <summary>Filters out the source of the presentation (filepath).</summary>
    Source,

    /// <summary>Filters out the any colors not used in designs.</summary>
    ExtraColors,

    /// <summary>Filters out any tags used in the presentation.</summary>
    Tags,

    /// <summary>Filters out built in document properties of the presentation document.</summary>
    BuiltInDocumentProperties,

    /// <summary>Filters out custom document properties of the presentation document.</summary>
    CustomDocumentProperties,

    /// <summary>Filters out document page dimensions information from the presentation.</summary>
    PageSetup,

    /// <summary>Filters out the run-time of the presentation.</summary>
    Runtime,

    /// <summary> Filters out presentation sections.</summary>
    Sections,

    /// <summary> Filters out the slide show setting of the presentation.</summary>
    SlideShowSettings
  }
}
