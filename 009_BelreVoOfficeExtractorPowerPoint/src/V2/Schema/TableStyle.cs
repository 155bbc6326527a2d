/*
 * A table style, identified by a string id and a name.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    public class TableStyle
    {
        public string Id { get; set; }
        public string Name { get; set; }
    }
}
