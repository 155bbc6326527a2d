/*
 * An extra color, kept only as its RGB string.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class ExtraColor
    {
        public string Rgb { get; set; }
    }
}
