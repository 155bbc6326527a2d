using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
  /// <summary>
  /// Defines filtering options for PowerPoint tables and their cell-level properties.
  /// </summary>
  public class TableContentFilterOptions : IOfficeExtractorFilter
  {
    /// <summary>
    /// Specifies whether to extract table content.
    /// Defaults to `true` (or enabled) if not explicitly set to `false` when omitted.
    /// </summary>
    /// <example>true</example>
    public bool? Include { get; set; }

    /// <summary>
    /// Range of cells to extract, specified as r1c1:r10c10. If omitted, all cells are extracted.
    /// </summary>
    public CellRangeFilter Range { get; set; }

    /// <summary>
    /// Explicitly includes or excludes table background fill.
    /// </summary>
    public bool? IncludeBackground { get; set; }

    /// <summary>
    /// Filter for cell borders and shape properties.
    /// </summary>
    public TableCellFilterOptions Cell { get; set; }

    /// <summary>
    /// Returns true if background is explicitly included or the cell filter is set and not explicitly excluded.
    /// </summary>
    public bool HasAnyPositiveChildFilter =>
        IncludeBackground == true || (Cell != null && Cell.Include != false);

    /// <summary>
    /// Returns a boolean if the given property should be extracted for tables.
    /// </summary>
    /// <param name="property">The table property to evaluate</param>
    /// <returns>True if it should be extracted</returns>
    /// <example>
    /// {
    ///   "include": true,
    ///   "includeBackground": false,
    ///   "cell": {
    ///     "include": true,
    ///     "borders": {...},
    ///     "cellShapeFilter": {
    ///       "include": false
    ///     }
    ///   },
    ///   "range": "r1c1:r10c10"
    /// }
    /// </example>
    public bool ShouldExtract(TablePropertyFilterType property)
    {
      // An explicit table exclusion overrides IncludeBackground and Cell.
      if (Include == false) return false;

      // IncludeBackground passes through as given; only true counts toward the allow-list in
      // HasAnyPositiveChildFilter.
      var result = property switch
      {
        TablePropertyFilterType.Background => IncludeBackground,
        TablePropertyFilterType.Cell => Cell != null ? Cell.Include ?? true : (bool?)null,
        _ => (bool?)null
      };

      // Allow-list mode: setting Cell alone drops the background unless IncludeBackground is true.
      if (HasAnyPositiveChildFilter)
        return result ?? false;

      // Default mode: keep everything not explicitly false, so IncludeBackground = false still
      // drops the background.
      return result != false;
    }
  }
}
