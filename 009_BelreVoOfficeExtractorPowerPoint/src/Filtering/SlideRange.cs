using System;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
  /// <summary>
  /// Represents a range of slides to extract.
  /// Can specify either an index range (start/end) or a specific slide ID.
  /// </summary>
  public class SlideRange
  {
    /// <summary>
    /// Start of the slide range (zero-based index).
    /// Null when using ID-based filtering.
    /// </summary>
    public int? Start { get; private set; }

    /// <summary>
    /// End of the slide range (zero-based index, inclusive).
    /// Null when using ID-based filtering or for unbounded ranges.
    /// </summary>
    public int? End { get; private set; }

    /// <summary>
    /// Specific slide ID to extract.
    /// When set, Start and End are null.
    /// </summary>
    public string SlideId { get; private set; }

    /// <summary>
    /// Indicates whether this range is ID-based rather than index-based.
    /// </summary>
    public bool IsIdBased => SlideId != null;

    /// <summary>
    /// Indicates whether this range is unbounded (open-ended).
    /// Only applicable to index-based ranges.
    /// Examples: "5-" (from slide 5 to end), "-" (all slides)
    /// </summary>
    public bool IsUnbounded => !IsIdBased && !End.HasValue;

    /// <summary>
    /// Private so instances come only from the factories, which hold either an index range or a
    /// slide ID, never both.
    /// </summary>
    private SlideRange() { }

    /// <summary>
    /// Creates a range filter for zero-based slide indexes.
    /// </summary>
    /// <param name="start">The zero-based slide index to start the range at (inclusive, 0 = first slide).</param>
    /// <param name="end">The zero-based slide index to end the range at (inclusive). If not specified, the range is open-ended.</param>
    /// <returns>Returns a new <see cref="SlideRange"/> object that filters slides from <paramref name="start"/> to <paramref name="end"/>.</returns>
    public static SlideRange FromIndexRange(int start, int? end = null)
    {
      // Indexes are zero-based, so 0 is the first slide and negatives are rejected.
      if (start < 0)
      {
        throw new ArgumentException("Start must be greater than or equal to 0 (zero-based index)", nameof(start));
      }

      // End is optional; only a supplied End is range-checked.
      if (end.HasValue && end.Value < 0)
      {
        throw new ArgumentException("End must be greater than or equal to 0 (zero-based index)", nameof(end));
      }

      // Start equal to End is allowed and selects a single slide, for example 3-3.
      if (end.HasValue && start > end.Value)
        throw new ArgumentException("Start must be less than or equal to End", nameof(start));

      // A null End leaves the range open-ended; ContainsIndex bounds it with the slide count.
      return new SlideRange { Start = start, End = end };
    }

    /// <summary>
    /// Creates a filter that uses a unique slide identifier to extract a specific slide.
    /// </summary>
    /// <param name="slideId">The Slide.SlideID, as specified in the slide.xml of the presentation. The range returned contains one slide</param>
    /// <returns>Returns a new <see cref="SlideRange"/> object that filters a slide with the <paramref name="slideId"/> unique identifier.</returns>
    public static SlideRange FromSlideId(string slideId)
    {
      // An empty ID is rejected because IsIdBased only tests for null, and an empty ID would then
      // match no slide.
      if (string.IsNullOrEmpty(slideId))
      {
        throw new ArgumentException("SlideId cannot be null or empty", nameof(slideId));
      }

      return new SlideRange { SlideId = slideId };
    }

    /// <summary>
    /// Returns a value indicating whether this instance of <see cref="SlideRange"/>
    /// contains a range that includes the zero-based index of a specified slide.
    /// </summary>
    /// <param name="slideIndex">The Slide.SlideIndex to check if it falls inside the filter range.</param>
    /// <param name="totalSlideCount">The total number of slideIndexes to extract. This is necessary for open ended ranges where End is not set.</param>
    /// <returns>Returns true of this instance of <see cref="SlideRange"/> contains <paramref name="slideIndex"/>; otherwise false.</returns>
    public bool ContainsIndex(int slideIndex, int totalSlideCount)
    {
      // An ID-based range never matches by index, even though Start is null.
      if (IsIdBased) return false;

      // Open-ended ranges run to the last slide. For example, Start 5 with 12 slides gives end 11.
      // When totalSlideCount is 0, end is -1 and nothing matches.
      var end = End ?? totalSlideCount - 1;
      // Start is never null here for index-based ranges, so the lifted comparison does not
      // silently yield false.
      return slideIndex >= Start && slideIndex <= end;
    }

    /// <summary>
    /// Returns a value indicating whether this instance of <see cref="SlideRange"/>
    /// contains a <paramref name="slideId"/> that matches the unique id supplied.
    /// </summary>
    /// <param name="slideId">The Slide.SlideID to check if it falls inside the filter range.</param>
    /// <returns>Returns true of this instance of <see cref="SlideRange"/> contains <paramref name="slideId"/>; otherwise false.</returns>
    public bool HasSlideId(string slideId)
    {
      // An index-based range never matches by ID.
      if (!IsIdBased) return false;

      // The comparison is ordinal and case-sensitive; a null slideId never matches because SlideId
      // is non-empty.
      return SlideId == slideId;
    }
  }
}
