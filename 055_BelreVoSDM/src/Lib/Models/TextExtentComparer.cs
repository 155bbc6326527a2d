using System.Collections.Generic;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>Orders text extents by their left edge, from left to right or from right to left.</summary>
    public class TextExtentComparer : IComparer<TextExtent>
    {
        private readonly bool _leftToRight;

        public TextExtentComparer(bool leftToRight)
        {
            _leftToRight = leftToRight;
        }

        public int Compare(TextExtent x, TextExtent y)
        {
            var result = x.Location.Left.CompareTo(y.Location.Left);
            return _leftToRight ? result : -result;
        }
    }
}
