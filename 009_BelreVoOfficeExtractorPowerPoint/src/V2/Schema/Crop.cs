/*
 * Crop geometry as two rectangles, picture offset and size against shape position and size, all
 * nullable floats.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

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
