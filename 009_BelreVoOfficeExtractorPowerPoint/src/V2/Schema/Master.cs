/*
 * A master: name, text styles, font and color schemes, its custom layouts and its own shapes;
 * Presentation also uses this type for its notes master.
 */
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class Master
{
    public string Name { get; set; }

    public TextStyles TextStyles { get; set; }

    public FontScheme FontScheme { get; set; }

    public ColorScheme ColorScheme { get; set; }

    public IList<CustomLayout> CustomLayouts { get; set; }

    public IList<Shape> Shapes { get; set; }
}
