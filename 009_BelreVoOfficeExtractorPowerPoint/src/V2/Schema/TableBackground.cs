/*
 * Table background made of a fill, a picture format, a reflection and a shadow, each a nested
 * object that may be null.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;

    public class TableBackground
    {
        public FillFormat Fill { get; set; }
        public PictureFormat Picture { get; set; }
        public ReflectionFormat Reflection { get; set; }
        public ShadowFormat Shadow { get; set; }
    }
}
