namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
  /// <summary>
  /// Common contract for filter sections that can be included or excluded.
  /// </summary>
  public interface IOfficeExtractorFilter
  {
    /// <summary>
    /// Specifies whether the section is extracted.
    /// </summary>
    bool? Include { get; set; }
  }
}
