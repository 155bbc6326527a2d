/*
 * Pairs a table cell border's side type with its line styling.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class CellBorder
{
    public CellBorderType? Type { get; set; }

    public LineFormat LineFormat { get; set; }
}
