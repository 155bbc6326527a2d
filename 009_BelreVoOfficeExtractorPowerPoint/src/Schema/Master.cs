/*
 * A slide master: name, text styles, font and color schemes, plus lists of its custom layouts and
 * its own shapes.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using System.Collections.Generic;

    public class Master
    {
        public string Name { get; set; }
        public TextStyles TextStyles { get; set; }
        public FontScheme FontScheme { get; set; }
        public ColorScheme ColorScheme { get; set; }
        public List<CustomLayout> CustomLayouts { get; set; }
        public List<Shape> Shapes { get; set; }
    }
}
