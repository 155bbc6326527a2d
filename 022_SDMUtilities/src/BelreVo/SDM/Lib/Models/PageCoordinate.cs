/*
 * Holds a point on a numbered page as float X and Y, plus an optional System.Drawing client point.
 * A negative page number marks it invalid, and ToPoint reduces it to integer coordinates through
 * the ToInt extension.
 */
using System.Drawing;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// System agnostic coordinate
    /// </summary>
    public struct PageCoordinate
    {
        public Point ClientCoordinate;

        public int Page;

        public float X;
        public float Y;

        public PageCoordinate(int page,
                              float x,
                              float y,
                              Point clientCoordinate)
        {
            Page = page;
            X = x;
            Y = y;
            ClientCoordinate = clientCoordinate;
        }

        /// <summary>
        /// Takes X and Y from the given point and leaves ClientCoordinate at (0,0).
        /// </summary>
        public PageCoordinate(int page,
                              Point pageCoordinate):
            this(page, pageCoordinate.X, pageCoordinate.Y, new Point())
        {
        }

        /// <summary>
        /// Page 0 counts as valid; only a negative page fails.
        /// </summary>
        public bool IsValid
        {
            get { return Page >= 0; }
        }


        public override string ToString()
        {
            return string.Format("[Page: {0} @ ({1},{2})]", Page, X, Y);
        }

        public Point ToPoint()
        {
            return new Point(X.ToInt(), Y.ToInt());
        }
    }
}
