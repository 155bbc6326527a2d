using System.Drawing;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// Text selected as it flows, from a start point to an end point on one page; its location is
    /// the rectangle those two points span.
    /// </summary>
    public class FlowingTextExtent : TextExtent
    {
        public FlowingTextExtent(string text, Point start, Point end, int page, int pageRotation = 0)
            : base(text, new PageRect(start.X, start.Y, end.X, end.Y, page), pageRotation)
        {
            Start = start;
            End = end;
        }

        public Point Start { get; private set; }

        public Point End { get; private set; }
    }
}
