using System;
using System.Text;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Batching
{
    /// <summary>
    /// Describes the margin for all four sides of a page.
    /// </summary>
    /// <remarks>
    /// Equality for page info is determined by all the individual properties, NOT by reference.
    /// 
    /// The remainder of batch options is always cloned so if a reference type is part of batch
    /// options then it always points to different values than the latest.  In other words,
    /// BatchOptions created a moment ago will never have the same object references as BatchOptions
    /// created currently.
    /// 
    /// This goes against normal reference equality so is special cased here.  This assumption might
    /// need to change in the future,  but currently references of properties are never compared and
    /// external consumers of BatchOptions that mutate reference type properties would break this assumption.
    /// </remarks>
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class PageMarginInfo : IEquatable<PageMarginInfo>
    {
        /// <summary>
        /// Two percent of a 
        /// 8.5x11 page,  the default unit of a page.
        /// </summary>
        public static double DefaultPageMargin
        {
            // The default margin is 20 page units on each side.
            get { return 20.0; }
        }

        /// <summary>
        /// Margin on the left side of the page
        /// </summary>
        [JsonProperty("LeftMargin")]
        public double LeftMargin { get; set; }

        /// <summary>
        /// Margin on the right side of the page
        /// </summary>
        [JsonProperty("RightMargin")]
        public double RightMargin { get; set; }

        /// <summary>
        /// Margin on the top side of the page
        /// </summary>
        [JsonProperty("TopMargin")]
        public double TopMargin { get; set; }

        /// <summary>
        /// Margin on the bottom side of the page
        /// </summary>
        [JsonProperty("BottomMargin")]
        public double BottomMargin { get; set; }

        /// <summary>
        /// One and a half percent of a
        /// 8.5x11 page
        /// </summary>
        public static double DefaultHeadingMargin
        {
            get
            {
                // The default gap between the heading text and the page margin is 15 units.
                return 15.0;
            }
        }

        /// <summary>
        /// Margin between the header text and the top margin
        /// </summary>
        [JsonProperty("HeaderMargin")]
        public double HeaderMargin { get; set; }

        /// <summary>
        /// Margin between the footer text and the bottom margin
        /// </summary>
        [JsonProperty("FooterMargin")]
        public double FooterMargin { get; set; }

        /// <summary>
        /// One and a half percent of a
        /// 8.5x11 page
        /// </summary>
        public static double DefaultChartSpacing
        {
            get
            {
                // The default space between neighbouring charts on a page is 15 units.
                return 15.0;
            }
        }

        /// <summary>
        /// Space between each chart on a page
        /// </summary>
        [JsonProperty("ChartSpacing")]
        public double ChartSpacing { get; set; }

        public PageMarginInfo()
        {
            // All four sides take the page-margin default; the header and footer gaps take the
            // heading default.
            TopMargin = BottomMargin = RightMargin = LeftMargin = PageMarginInfo.DefaultPageMargin;
            FooterMargin = HeaderMargin = PageMarginInfo.DefaultHeadingMargin;
            ChartSpacing = PageMarginInfo.DefaultChartSpacing;
        }

        public override string ToString()
        {
            System.Diagnostics.Contracts.Contract.Ensures(System.Diagnostics.Contracts.Contract.Result<string>() != null);
            var toStringBuilder = new StringBuilder();
            toStringBuilder.AppendFormat("Header: {0}", HeaderMargin);
            toStringBuilder.AppendLine();
            toStringBuilder.AppendFormat("Footer: {0}", FooterMargin);
            toStringBuilder.AppendLine();
            toStringBuilder.AppendFormat("Top: {0}", TopMargin);
            toStringBuilder.AppendLine();
            toStringBuilder.AppendFormat("Bottom: {0}", BottomMargin);
            toStringBuilder.AppendLine();
            toStringBuilder.AppendFormat("Left: {0}", LeftMargin);
            toStringBuilder.AppendLine();
            toStringBuilder.AppendFormat("Right: {0}", RightMargin);
            toStringBuilder.AppendLine();
            toStringBuilder.AppendFormat("Chart Spacing: {0}", ChartSpacing);
            return toStringBuilder.ToString();
        }

        #region Equality operators and implementation

        /// <summary>
        /// Returns if two page infos are equal
        /// </summary>
        /// <param name="left"></param>
        /// <param name="right"></param>
        /// <returns></returns>
        public static bool operator ==(PageMarginInfo left, PageMarginInfo right)
        {
            return object.Equals(left, right);
        }

        /// <summary>
        /// Returns if two page infos are not equal
        /// </summary>
        /// <param name="left"></param>
        /// <param name="right"></param>
        /// <returns></returns>
        public static bool operator !=(PageMarginInfo left, PageMarginInfo right)
        {
            return !object.Equals(left, right);
        }

        public override bool Equals(object obj)
        {
            if (null == obj)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((PageMarginInfo) obj);
        }

        public override int GetHashCode()
        {
            // The hash is built from the same seven values that Equals compares.
            unchecked
            {
                int hash = 17;
                hash = hash * 31 + LeftMargin.GetHashCode();
                hash = hash * 31 + RightMargin.GetHashCode();
                hash = hash * 31 + TopMargin.GetHashCode();
                hash = hash * 31 + BottomMargin.GetHashCode();
                hash = hash * 31 + HeaderMargin.GetHashCode();
                hash = hash * 31 + FooterMargin.GetHashCode();
                hash = hash * 31 + ChartSpacing.GetHashCode();
                return hash;
            }
        }

        public bool Equals(PageMarginInfo other)
        {
            if (null == other)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // All seven values are compared with double.Equals, which treats NaN as equal to NaN,
            // unlike the == operator.
            return LeftMargin.Equals(other.LeftMargin) &&
                   RightMargin.Equals(other.RightMargin) &&
                   TopMargin.Equals(other.TopMargin) &&
                   BottomMargin.Equals(other.BottomMargin) &&
                   HeaderMargin.Equals(other.HeaderMargin) &&
                   FooterMargin.Equals(other.FooterMargin) &&
                   ChartSpacing.Equals(other.ChartSpacing);
        }

        #endregion
        
    }
}
