using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
  /// <summary>
  /// Defines granular filtering options for a PowerPoint table cell, including borders and cell shape.
  /// </summary>
  public class TableCellFilterOptions : IOfficeExtractorFilter
  {
    /// <summary>
    /// Specifies whether to extract table cell elements.
    /// Defaults to `true` (or enabled) if not explicitly set to `false` when omitted.
    /// </summary>
    /// <example>true</example>
    public bool? Include { get; set; }

    /// <summary>
    /// Filter options for table cell borders, including all four corners and diagonals.
    /// </summary>
    public BasicFilterOptions Borders { get; set; }

    /// <summary>
    /// Filter options for cell shape, including margins, word wrap and anchoring.
    /// </summary>
    public CellShapeSectionFilterOptions CellShapeFilter { get; set; }

    /// <summary>
    /// Returns true if any of Borders or CellShapeFilter is set and not explicitly excluded.
    /// </summary>
    public bool HasAnyPositiveChildFilter =>
        (Borders != null && Borders.Include != false) ||
        (CellShapeFilter != null && CellShapeFilter.Include != false);

    /// <summary>
    /// Returns true if the given <see cref="TableCellPropertyFilterType"/> should be extracted.
    /// </summary>
    /// <param name="property">The table cell property to inspect.</param>
    /// <returns>True if extraction is enabled; otherwise false.</returns>
    public bool ShouldExtract(TableCellPropertyFilterType property)
    {
      // An explicit exclusion of the cell wins over any child setting, so nothing below is
      // consulted.
      if (Include == false) return false;

      // Null means the child filter was not given; an unset Include on a given child counts as
      // true.
      var result = property switch
      {
        TableCellPropertyFilterType.Borders => Resolve(Borders),
        TableCellPropertyFilterType.Shape => CellShapeFilter != null ? CellShapeFilter.Include ?? true : (bool?)null,
        _ => (bool?)null
      };

      // Once any child is positively set, the filter works as an allow-list: unset children are
      // dropped. For example, Borders set alone keeps Borders but drops Shape.
      if (HasAnyPositiveChildFilter)
        return result ?? false;

      // With no positive child, everything is kept unless explicitly set to false.
      return result != false;
    }

    /// <summary>
    /// Null when the filter is absent, so the caller can tell "not given" apart from "given and
    /// included".
    /// </summary>
    private static bool? Resolve(BasicFilterOptions filter) =>
        filter != null ? filter.Include ?? true : (bool?)null;
  }
}
