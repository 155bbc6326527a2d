using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;


namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Provides the methods necessary for adding PowerPoint shapes to a PowerPoint slide.
    /// </summary>
    public static class PowerPointShapeAdder
    {
        /// <summary>
        /// Add a rectangle shape to a target slide
        /// </summary>
        public static Shape AddRectangleToSlide(Slide slide, int left, int top, int width, int height)
        {
            // Values are in points and the new shape takes the slide's default style.
            return slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, left, top, width, height);
        }

        /// <summary>
        /// Add a copy of a shape onto the the shape's slide
        /// </summary>
        public static Shape AddCopyOfShape(Shape originalShape)
        {
            var shapes = originalShape.Duplicate();

            // Duplicate returns a collection of 1
            return shapes[1];
        }
    }
}
