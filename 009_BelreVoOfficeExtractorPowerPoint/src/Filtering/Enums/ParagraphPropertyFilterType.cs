namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines the Paragraph properties that can be filtered.
  /// </summary>
  public enum ParagraphPropertyFilterType
  {
    /// <summary>Filters out the paragraph text.</summary>
    Text,

    /// <summary>Filters out the paragraph formatting.</summary>
    ParagraphFormat,

    /// <summary>Filters out the runs of a paragraph.</summary>
    Runs
  }
}
