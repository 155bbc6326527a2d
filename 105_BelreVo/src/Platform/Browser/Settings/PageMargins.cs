/*
 * Holds the six print page margins, read from an array in left, top, right, bottom, header, footer
 * order. Margins are compared by value with FloatMath.Compare on each field.
 */
using System;
using ArithmeticUtilities;
using BelreVo.Interop.BrowserMp;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Represents a PrintOptions Page Margin.
    /// Corelates to BelreVo.uilib.xml.browser.PageMargins
    /// </summary>
    public class PageMargins
    {
        public double Left { get; private set; }

        public double Right { get; private set; }

        public double Top { get; private set; }

        public double Bottom { get; private set; }

        public double Header { get; private set; }

        public double Footer { get; private set; }

        /// <summary>
        /// The array must hold at least four values. Header and footer are read only when it holds
        /// exactly six, so a five-value array such as {1, 1, 1, 1, 0.5} leaves both at 0 and
        /// ignores the fifth value.
        /// </summary>
        public PageMargins(double[] margins)
        {
            this.Left = margins[0];
            this.Top = margins[1];
            this.Right = margins[2];
            this.Bottom = margins[3];

            //footer and header are optional fields
            if(margins.Length == 6)
            {
                this.Header = margins[4];
                this.Footer = margins[5];
            }
        }

        public bool Equals(PageMargins other)
        {
            return
                FloatMath.Compare(this.Left, other.Left) &&

                FloatMath.Compare(this.Right, other.Right) &&

                FloatMath.Compare(this.Top, other.Top) &&

                FloatMath.Compare(this.Bottom, other.Bottom) &&

                FloatMath.Compare(this.Header, other.Header) &&

                FloatMath.Compare(this.Footer, other.Footer);
        }

        public override bool Equals(object obj)
        {
            // Checks reference identity first, so the same instance is equal without comparing
            // fields.
            if(this == obj)
            {
                return true;
            }

            var rhs = obj as PageMargins;

            if(rhs == null)
            {
                return false;
            }

            return this.Equals(rhs);
        }

        public override int GetHashCode()
        {
            // Combines the six field hashes with XOR, so field order does not affect the result;
            // swapping the Left and Right values gives the same hash.
            return
                this.Left.GetHashCode() ^
                this.Right.GetHashCode() ^
                this.Top.GetHashCode() ^
                this.Bottom.GetHashCode() ^
                this.Header.GetHashCode() ^
                this.Footer.GetHashCode();
        }
    }
}
