using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
  /// <summary>
  /// Defines filtering options for PowerPoint slides.
  /// </summary>
  public class SlidesFilterOptions : IOfficeExtractorFilter
  {
    /// <summary>
    /// Specifies whether to extract slides.
    /// Defaults to `true` (or enabled) if not explicitly set to `false` when omitted.
    /// </summary>
    /// <example>true</example>
    public bool? Include { get; set; }

    /// <summary>
    /// Filter options for slide tags.
    /// </summary>
    public BasicFilterOptions Tags { get; set; }

    /// <summary>
    /// Filter options for the background of the slide.
    /// </summary>
    public BasicFilterOptions Background { get; set; }

    /// <summary>
    /// Filter options for the headers and footers of the slide.
    /// </summary>
    public BasicFilterOptions HeadersFooters { get; set; }

    /// <summary>
    /// Filter options for the notes page of the slide.
    /// </summary>
    public BasicFilterOptions NotesPage { get; set; }

    /// <summary>
    /// Filter options for shapes on a slide.
    /// Shapes are extracted unless explicitly excluded.
    /// </summary>
    public ShapesFilterOptions Shapes { get; set; }

    /// <summary>
    /// Returns true if any child-level filter is set and not explicitly excluded.
    /// </summary>
    public bool HasAnyPositiveChildFilter =>
        (Tags != null && Tags.Include != false) ||
        (Background != null && Background.Include != false) ||
        (HeadersFooters != null && HeadersFooters.Include != false) ||
        (NotesPage != null && NotesPage.Include != false) ||
        (Shapes != null && Shapes.Include != false);

    /// <summary>
    /// Returns true if the given <see cref="SlidePropertyFilterType"/> should be extracted.
    /// </summary>
    /// <param name="property">The property to evaluate.</param>
    /// <returns>True if it should be extracted.</returns>
    /// <example>
    /// {
    ///   "include": true,
    ///   "tags": false,
    ///   "background": false,
    ///   "headersFooters": false,
    ///   "notesPage": false,
    ///   "shapes": {...}
    /// }
    /// </example>
    public bool ShouldExtract(SlidePropertyFilterType property)
    {
      // An explicit slides exclusion overrides every child filter.
      if (Include == false) return false;

      // Each child resolves to null when absent, and to its Include, or true when unset, when
      // present.
      var result = property switch
      {
        SlidePropertyFilterType.Tags => Resolve(Tags),
        SlidePropertyFilterType.Background => Resolve(Background),
        SlidePropertyFilterType.HeadersFooters => Resolve(HeadersFooters),
        SlidePropertyFilterType.NotesPage => Resolve(NotesPage),
        SlidePropertyFilterType.Shapes => Shapes != null ? Shapes.Include ?? true : (bool?)null,
        _ => (bool?)null
      };

      // Any positively set child switches to allow-list mode. For example, only Shapes set means
      // tags, background, headers/footers and notes page are skipped.
      if (HasAnyPositiveChildFilter)
        return result ?? false;

      // With no positive child, only explicit false exclusions are honoured.
      return result != false;
    }

    /// <summary>
    /// Returns true if the notes page should be extracted.
    /// </summary>
    public bool ShouldExtractNotesPage => ShouldExtract(SlidePropertyFilterType.NotesPage);

    /// <summary>
    /// Same resolution as the other filters: absent gives null, present and unset gives true.
    /// </summary>
    private static bool? Resolve(BasicFilterOptions filter) =>
        filter != null ? filter.Include ?? true : (bool?)null;
  }
}
