/*
 * Points to one shape by layout name and shape id.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class LayoutShapeRefDto
    {
        public string LayoutName { get; set; }

        public string ShapeId { get; set; }
    }
}
