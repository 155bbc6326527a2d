/*
 * Describes a print page size: either a named PageType parsed from a string, or a CUSTOM size
 * given by length and width. Sizes are compared by type and by FloatMath.Compare on the two
 * dimensions.
 */
using System;
using ArithmeticUtilities;
using BelreVo.Interop.BrowserMp;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Represents a page size for PrintOptions.
    /// Corelates to BelreVo.uilib.xml.browser.PageSize
    /// </summary>
    public class PageSize
    {
        public PageType Type { get; private set; }

        public double Length { get; private set; }

        public double Width { get; private set; }

        public PageSize(string type)
        {
            // Parsing ignores case; a name that matches no PageType member throws from Enum.Parse.
            // Length and Width stay 0 for named types.
            var pType = (PageType)Enum.Parse(typeof(PageType), type, true);

            if(pType == PageType.CUSTOM)
            {
                // CUSTOM is only traced as an error here; the type is still set, with both
                // dimensions left at 0.
                System.Diagnostics.Trace.TraceError("hey, you shouldn't set this to custom. use the other constructor.");
            }

            this.Type = pType;
        }

        public PageSize(double length, double width)
        {
            this.Type = PageType.CUSTOM;

            this.Length = length;
            this.Width = width;
        }

        //I only care about Custom PTypes
        public bool Equals(PageSize other)
        {
            // Named types carry 0 for both dimensions, so two sizes of the same named type also
            // pass the dimension checks and compare equal.
            return this.Type == other.Type &&

                FloatMath.Compare(this.Length, other.Length) &&

                FloatMath.Compare(this.Width, other.Width);
        }

        public override bool Equals(object obj)
        {
            if(this == obj)
            {
                return true;
            }

            var rhs = obj as PageSize;

            if(rhs == null)
            {
                return false;
            }

            return this.Equals(rhs);
        }

        public override int GetHashCode()
        {
            return
                this.Type.GetHashCode() ^
                this.Length.GetHashCode() ^
                this.Width.GetHashCode();
        }
    }
}
