/*
 * Pairs a shape's numeric PowerPoint ID with the SlideID of the slide that contains it.
 */
namespace BelreVo.Utilities.Office.Finster.Types
{
    public class ShapeLocation
    {
        public int ShapeId { get; set; }
        public int SlideId { get; set; }

        public ShapeLocation(int shapeId, int slideId)
        {
            ShapeId = shapeId;
            SlideId = slideId;
        }
    }
}
