/*
 * Finds a Shape by numeric id within a presentation; findWithoutSlideId defaults to false.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface IPowerPointShapeSelector
    {
        Shape GetShapeByID(Presentation currentPresentation, int shapeId, int currentSlideId, bool findWithoutSlideId = false);
    }
}
