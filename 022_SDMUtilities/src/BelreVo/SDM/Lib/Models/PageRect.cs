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
    }
}
