using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
  /// <summary>
  /// Options to reduce the result set by filtering out specified PowerPoint features.
  /// </summary>
  public class ExtractorFilterOptions
  {
    /// <summary>
    /// Filter options for slides. Requires the presentation to be extracted to use this filter.
    /// </summary>
    public SlidesFilterOptions SlidesFilter { get; set; }

    /// <summary>
    /// Filter options for slide designs. Requires the presentation to be extracted to use this filter.
    /// </summary>
    public DesignsFilterOptions DesignsFilter { get; set; }

    /// <summary>
    /// Filter options for the notes master of the presentation.
    /// </summary>
    public BasicFilterOptions NotesMasterFilter { get; set; }

    /// <summary>
    /// Filter options for characteristics of the entire presentation.
    /// </summary>
    public PresentationFilterOptions PresentationFilter { get; set; }

    /// <summary>
    /// Optional list of slide ranges to extract.
    /// If null or empty, ALL slides are extracted (backward compatible).
    /// Supports both index-based ranges and ID-based extraction.
    ///
    /// <remarks>
    /// Ensure the list of SlideRanges do NOT intersect, and ensure that slide indexes are re-numbered accordingly.
    /// </remarks>
    /// </summary>
    /// <example>
    /// [
    ///   SlideRange.FromIndexRange(6, 10);
    ///   SlideRange.FromSlideId("103");
    ///   SlideRange.FromIndexRange(15);
    /// ]
    /// </example>
    public IList<SlideRange> IncludeSlideRanges { get; set; }

    /// <summary>
    /// Returns true if any sub-filter within this instance is set and not explicitly excluded.
    /// </summary>
    public bool HasAnyPositiveSection =>
        (SlidesFilter != null && SlidesFilter.Include != false) ||
        (DesignsFilter != null && DesignsFilter.Include != false) ||
        (NotesMasterFilter != null && NotesMasterFilter.Include != false) ||
        (PresentationFilter != null && PresentationFilter.Include != false);
    
    /// <summary>
    /// Determines whether slides should be extracted.
    /// Returns true if <see cref="SlidesFilter"/> is set and not excluded,
    /// or if it is null and no sibling filter is set.
    /// </summary>
    /// <example>true</example>
    public bool ShouldExtractSlides => Resolve(SlidesFilter);

    /// <summary>
    /// Determines whether design (layout) information should be extracted.
    /// Returns true only if <see cref="DesignsFilter"/> is null or marked with <c>Include = true</c>.
    /// </summary>
    public bool ShouldExtractDesigns => Resolve(DesignsFilter);

    /// <summary>
    /// Determines whether the notes master should be extracted.
    /// Returns true only if <see cref="NotesMasterFilter"/> is null or marked with <c>Include = true</c>.
    /// </summary>
    public bool ShouldExtractNotesMaster => Resolve(NotesMasterFilter);

    /// <summary>
    /// Determines whether presentation information should be extracted.
    /// Returns true only if <see cref="PresentationFilter"/> is null or marked with <c>Include = true</c>.
    /// </summary>
    public bool ShouldExtractPresentation => Resolve(PresentationFilter);

    /// <summary>
    /// Resolves whether to extract a corresponding section.
    /// Returns false if the matching filter section is explicitly excluded.
    /// Returns false if the section is not set but a sibling section is.
    /// Returns true otherwise.
    /// </summary>
    /// <param name="section">The section to resolve</param>
    /// <returns>True if it should be extracted</returns>
    private bool Resolve(IOfficeExtractorFilter section)
    {
      // An explicit exclusion always wins, even when no other section is set.
      if (section?.Include == false) return false;
      // If any section is positively set, only the sections that were given are extracted. For
      // example, setting only SlidesFilter skips designs, notes master and presentation. With no
      // positive section, everything is extracted. A section given with Include = false does not
      // make this true.
      return !HasAnyPositiveSection || section != null;
    }
  }
}
