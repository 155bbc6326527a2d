namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines types of slide properties that can be filtered.
  /// </summary>
  public enum SlidePropertyFilterType
  {
    /// <summary>Filters out slide tags.</summary>
    Tags,

    /// <summary>Filters out the background of the slide.</summary>
    Background,

    /// <summary>Filters out the headers/footers of the slide.</summary>
    HeadersFooters,

    /// <summary>Filters out the notes page of the slide.</summary>
    NotesPage,

    /// <summary>Filters out shapes present on the slide.</summary>
    Shapes,
  }
}
