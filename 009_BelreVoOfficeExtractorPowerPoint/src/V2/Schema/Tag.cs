/*
 * A string name and value pair, as listed by shapes and slides.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    public class Tag
    {
        public string Name { get; set; }
        public string Value { get; set; }
    }
}
