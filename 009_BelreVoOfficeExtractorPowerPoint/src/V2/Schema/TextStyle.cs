/*
 * A text style as a list of levels, each TextStyleLevel giving a nullable level number with a
 * paragraph format and a font.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
    using System.Collections.Generic;

    public class TextStyle
    {
        public IList<TextStyleLevel> Levels { get; set; }
    }

    public class TextStyleLevel
    {
        public int? Level { get; set; }
        public ParagraphFormat ParagraphFormat { get; set; }
        public Font Font { get; set; }
    }
}
