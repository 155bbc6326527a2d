/*
 * Title, body and default text styles, each a TextStyle that may be null.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

    public class TextStyles
    {
        public TextStyle Title { get; set; }
        public TextStyle Body { get; set; }
        public TextStyle Default { get; set; }
    }
}
