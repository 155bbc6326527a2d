/*
 * Points to one master shape by its shape id alone.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class MasterShapeRefDto
    {
        public string ShapeId { get; set; }
    }
}
