namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines TextFrame properties (including paragraphs) that can be filtered.
  /// </summary>
  public enum TextFramePropertyFilterType
  {
    /// <summary>Filters out the text frame full text word wrap property.</summary>
    Text,
    
    /// <summary>Filters out the text frame word wrap margins and formatting style.</summary>
    TextFrameFormat,
    
    /// <summary>Filters out paragraph formatting and run-level properties.</summary>
    Paragraphs
  }
}
