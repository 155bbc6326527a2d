/*
 * A placeholder's name, its placeholder type and the shape type it contains.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class PlaceholderFormat
{
    public ShapeType? ContainedType { get; set; }

    public string Name { get; set; }

    public PlaceholderType? Type { get; set; }
}
