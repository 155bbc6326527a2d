using System;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// A rectangle on one page of a PDF document.
    /// </summary>
    public struct PageRect
    {
        public readonly int Left;
        public readonly int Top;
        public readonly int Right;
        public readonly int Bottom;
        public readonly int Page;

        public PageRect(int left, int top, int right, int bottom, int page)
        {
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
            Page = page;
        }

        public PageRect(Rect rect, int page) : this(rect.Left, rect.Top, rect.Right, rect.Bottom, page)
        {
        }

        /// <summary>The rectangle without its page (Y grows upward: Top is above Bottom).</summary>
        public Rect BoundingBox => new Rect(Left, Top, Right, Bottom);

        public bool Empty => BoundingBox.Empty;

        public int Area => BoundingBox.Width * BoundingBox.Height;

        /// <summary>The rectangle as the table finder reads it; the page is handed on beside it.</summary>
        public string Xml => BoundingBox.Xml;

        /// <summary>True when this rectangle lies within <paramref name="other"/> on the same page.</summary>
        public bool IsInside(PageRect other) =>
            Page == other.Page && Left >= other.Left && Right <= other.Right && Top <= other.Top && Bottom >= other.Bottom;

        /// <summary>True when the two rectangles share more than an edge on the same page.</summary>
        public bool IsOverlapped(PageRect other) => Page == other.Page && BoundingBox.IntersectsWith(other.BoundingBox);

        /// <summary>The area the two rectangles share; 0 when they do not overlap.</summary>
        public int OverlappedArea(PageRect other)
        {
            if (!IsOverlapped(other))
            {
                return 0;
            }

            var width = Math.Min(Right, other.Right) - Math.Max(Left, other.Left);
            var height = Math.Min(Top, other.Top) - Math.Max(Bottom, other.Bottom);
            return width * height;
        }
    }
}
