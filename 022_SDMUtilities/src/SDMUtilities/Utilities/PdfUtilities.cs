using System.Drawing;

namespace SDMUtilities.Utilities
{
    public static class PdfUtilities
    {
        /// <summary>
        /// Sort two points by checking which point is located upper than the other (uppermost point will have the smaller Y value)
        /// </summary>
        public static void SortByTopMost(ref Point first, ref Point second)
        {

            // For two equal points IsBefore is false, so they are not swapped.
            if (IsBefore(second, first))
            {
                var swapPoint = first;
                first = second;
                second = swapPoint;
            }
        }

        /// <summary>
        /// Returns true when first has the larger Y, or the same Y and a smaller X. For example
        /// (5,10) is before (3,2), and (1,4) is before (2,4).
        /// </summary>
        public static bool IsBefore(this PointF first, PointF second)
        {
            if (first.Y > second.Y)
                return true;
            if (first.Y < second.Y)
                return false;
            return first.X < second.X;
        }
    }
}
