/*
 * Integer rectangle with Top as the larger y, as the two-point constructor and IntersectsWith
 * assume. The constructor fixes the derived Width, Height, Empty and corner points, and the merge,
 * padding, containment and intersection methods build on or compare against those values.
 * MergeInitializer is the identity for MergeWith, so folding a set of rectangles starting from it
 * yields their bounding box.
 */
using System;
using System.Windows;

namespace BelreVo.SDM.Lib.Models
{
    public struct Rect
    {
        /// <summary>
        /// Left and Bottom start at the largest int and Top and Right at the smallest, so
        /// MergeInitializer.MergeWith(new Rect(10, 50, 30, 20)) gives (10, 50, 30, 20).
        /// </summary>
        public static readonly Rect MergeInitializer = new Rect(Int32.MaxValue, Int32.MinValue, Int32.MinValue, Int32.MaxValue);
        public readonly int Bottom;
        public readonly Point BottomRight;
        public readonly bool Empty;
        public readonly int Height;
        public readonly int Left;
        public readonly int Right;
        public readonly int Top;
        public readonly Point TopLeft;

        public readonly int Width;

        public Rect(int left, int top, int right, int bottom) {
			Left = left;
			Top = top;
			Right = right;
			Bottom = bottom;
			// Absolute differences keep Width and Height non-negative even when corners come in
			// swapped, e.g. (10, 20, 30, 50) gives Height 30.
			Height = Math.Abs(Top - Bottom);
			Width = Math.Abs(Right - Left);
			// Empty needs both sides to be zero; a zero-width line that has some height is not
			// empty.
			Empty = Height == 0 && Width == 0;
			TopLeft = new Point(left, top);
			BottomRight = new Point(right, bottom);
		}

		/// <summary>The rectangle two corners span, whichever way round they are given (Top the higher).</summary>
		public Rect(System.Drawing.Point first, System.Drawing.Point second)
		    : this(Math.Min(first.X, second.X), Math.Max(first.Y, second.Y), Math.Max(first.X, second.X), Math.Min(first.Y, second.Y)) {}

		public Rect(Block block)
		    : this(Convert.ToInt32(block.Left), Convert.ToInt32(block.Top), Convert.ToInt32(block.Right), Convert.ToInt32(block.Bottom)) {}

		public string Xml
		{
			get { return "<DRect t=\"" + Top + "\" l=\"" + Left + "\" b=\"" + Bottom + "\" r=\"" + Right + "\" />"; }
		}

        public bool Equals(Rect rect)
        {
            return (rect.Top == Top && rect.Bottom == Bottom && rect.Left == Left && rect.Right == Right);
        }

        public override bool Equals(object obj)
        {
            if(!(obj is Rect)) return false;
            return Equals((Rect) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Equal rectangles XOR the same four values, so they hash alike, as Equals
                // requires.
                return (0 ^ Left.GetHashCode() ^ Top.GetHashCode() ^ Right.GetHashCode() ^ Bottom.GetHashCode());
            }
        }

		public static bool operator ==(Rect a, Rect b)
		{
		    return a.Equals(b);
		}

		public bool Contains(int x, int y)
		{
			// Inclusive on every edge and independent of corner order: (10, 50, 30, 20) contains
			// (30, 20).
			return (Math.Min(Left, Right) <= x && Math.Max(Left, Right) >= x) && (Math.Max(Top, Bottom) >= y && Math.Min(Top, Bottom) <= y);
		}

		public override string ToString()
		{
			return Left + "," + Top + "," + Right + "," + Bottom;
		}

	    public Rect MergeWith(Rect y)
	    {
	        return new Rect(Math.Min(Left, y.Left),
	                        Math.Max(Top, y.Top),
	                        Math.Max(Right, y.Right),
	                        Math.Min(Bottom, y.Bottom));
	    }

	    public Rect AddPadding(Thickness padding)
	    {
	        // Grows the rectangle outward for y-up coordinates: Left and Bottom decrease by their
	        // padding, while Top and Right increase.
	        return new Rect((Left - padding.Left.ToInt())
	                        , (Top + padding.Top.ToInt()),
	                        (Right + padding.Right.ToInt()),
	                        (Bottom - padding.Bottom.ToInt()));
	    }

	    public bool IntersectsWith(Rect rect)
	    {
	        // The comparisons are strict, so rectangles that only share an edge do not intersect.
	        return TopLeft.X < rect.BottomRight.X &&
	               BottomRight.X > rect.TopLeft.X &&
	               TopLeft.Y > rect.BottomRight.Y &&
	               BottomRight.Y < rect.TopLeft.Y;
	    }

	    public static bool operator !=(Rect a,
	                                   Rect b)
	    {
	        return !a.Equals(b);
	    }
	}
}
