/*
 * Holds the seven WPF points that outline an info box with an arrow, all set together through one
 * constructor.
 */
using System.Windows;
namespace BelreVo.Platform.Presentation
{
    struct InfoBoxDrawingPoints
    {
        public Point topLeftVertex;
        public Point topRightVertex;
        public Point bottomRightVertex;
        public Point arrowLeftVertex;
        public Point arrowCenterVertex;
        public Point arrowRightVertex;
        public Point bottomLeftVertex;

        /// <summary>
        /// Parameter order differs from field order: bottom-left comes before bottom-right, and the
        /// three arrow points come last, so positional arguments must follow this list, not the
        /// field list.
        /// </summary>
        public InfoBoxDrawingPoints(Point _topLeftVertex, Point _topRightVertex, Point _bottomLeftVertex, Point _bottomRightVertex,
            Point _arrowLeftVertex, Point _arrowCenterVertex, Point _arrowRightVertex)
        {
            topLeftVertex = _topLeftVertex;
            topRightVertex = _topRightVertex;
            bottomLeftVertex = _bottomLeftVertex;
            bottomRightVertex = _bottomRightVertex;

            arrowLeftVertex = _arrowLeftVertex;
            arrowCenterVertex = _arrowCenterVertex;
            arrowRightVertex = _arrowRightVertex;
        }
    }
}
