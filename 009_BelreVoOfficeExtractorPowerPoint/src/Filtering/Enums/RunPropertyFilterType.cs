namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums
{
  /// <summary>
  /// Defines the Run properties that can be filtered.
  /// </summary>
  public enum RunPropertyFilterType
  {
    /// <summary>Filters out the run text.</summary>
    Text,

    /// <summary>Filters out the run formatting.</summary>
    RunFormat
  }
}
