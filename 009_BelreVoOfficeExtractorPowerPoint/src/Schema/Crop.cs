/*
 * Crop geometry as two nullable float rectangles, one for the picture offset and size and one for
 * the shape bounds, set independently.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class Crop
    {
        public float? PictureOffsetX { get; set; }
        public float? PictureOffsetY { get; set; }
        public float? PictureWidth { get; set; }
        public float? PictureHeight { get; set; }
        public float? ShapeLeft { get; set; }
        public float? ShapeTop { get; set; }
        public float? ShapeWidth { get; set; }
        public float? ShapeHeight { get; set; }
    }
}
