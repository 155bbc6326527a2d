using System.Windows;
using System.Windows.Controls.Primitives;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Where an info box goes: the side it settled on, the screen point of its arrow's origin (none
    /// when the box follows the mouse), and how far the arrow is shifted along its edge.
    /// </summary>
    internal class InfoBoxPlacementInfo
    {
        public InfoBoxPlacementInfo(PlacementMode placementMode, Point? origin, double arrowOffset)
        {
            PlacementMode = placementMode;
            Origin = origin;
            ArrowOffset = arrowOffset;
        }

        public PlacementMode PlacementMode { get; }
        public Point? Origin { get; }
        public double ArrowOffset { get; }
    }
}
