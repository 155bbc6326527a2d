using System;
using System.ComponentModel;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using JetBrains.Annotations;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Batching
{
    /// <summary>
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
    /// </summary>
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class PageLayoutInfo : IEquatable<PageLayoutInfo>
    {
        /// <summary>
        /// Describes the orientation of a page
        /// </summary>
        public enum PageOrientationType
        {
            /// <summary>
            /// Represents a page that is taller then it is wide
            /// </summary>
            [Description("Portrait")]  
            Portrait = 1,

            /// <summary>
            /// Represents a page that is wider then it is tall
            /// </summary>
            [Description("Landscape")] 
            Landscape = 2,
        };

        /// <summary>
        /// Describes what is grouped together when laying out more then one chart on a page.
        /// </summary>
        public enum GroupByType
        {
            /// <summary>
            /// Group charts by ticker
            /// </summary>
            [Description("Ticker")] 
            Ticker = 0,

            /// <summary>
            /// Group charts by chart
            /// </summary>
            [Description("Chart")] 
            Chart,
        };

        /// <summary>
        /// Describes the layout of charts on a page
        /// </summary>
        public enum LayoutType
        {
            /// <summary>
            /// Vertical, Horizontal
            /// </summary>
            [Description("A")] 
            A = 0,

            /// <summary>
            /// Horizontal, Vertical
            /// </summary>
            [Description("B")] 
            B,

            /// <summary>
            /// Corner, Corner
            /// </summary>
            [Description("C")] 
            C,
        };

        /// <summary>
        /// Defaults for a new layout are one landscape chart per page, grouped by chart, with
        /// Layout left at A (zero).
        /// </summary>
        private PageOrientationType _pageOrientation = PageOrientationType.Landscape;
        private GroupByType _groupType = GroupByType.Chart;
        private LayoutType _layout;
        private int _chartsPerPage = 1;

        /// <summary>
        /// Enum values go to JSON through their Description text rather than their numeric value,
        /// so renaming a Description changes the stored format.
        /// </summary>
        [JsonProperty("PageOrientation")]
        [JsonConverter(typeof (EnumTypeDescriptionJsonConverter<PageOrientationType>))]
        public PageOrientationType PageOrientation
        {
            get { return _pageOrientation; }
            set { _pageOrientation = value; }
        }

        [JsonProperty("GroupBy")]
        [JsonConverter(typeof(EnumTypeDescriptionJsonConverter<GroupByType>))]
        public GroupByType GroupBy
        {
            get { return _groupType; }
            set { _groupType = value; }
        }

        [JsonProperty("Layout")]
        [JsonConverter(typeof (EnumTypeDescriptionJsonConverter<LayoutType>))]
        public LayoutType Layout
        {
            get { return _layout; }
            set { _layout = value; }
        }

        /// <summary>
        /// Number of charts to display per page
        /// </summary>
        /// <remarks>
        /// Using a property setter here to clamp the value to at least one chart per page
        /// </remarks>
        [JsonProperty("ChartsPerPage")]
        public int ChartsPerPage
        {
            get { return _chartsPerPage; }
            // Zero or negative counts become 1, so a page always holds at least one chart; for
            // example, setting -3 stores 1.
            set { _chartsPerPage = Math.Max(1, value); }
        }

        public PageLayoutInfo()
        {
        }

        #region Equality operators and implementation

        /// <summary>
        /// Returns if two page infos are equal
        /// </summary>
        /// <param name="left"></param>
        /// <param name="right"></param>
        /// <returns></returns>
        public static bool operator ==(PageLayoutInfo left, PageLayoutInfo right)
        {
            // object.Equals handles null on either side before calling the override, so two nulls
            // compare equal and a single null compares unequal.
            return object.Equals(left, right);
        }

        /// <summary>
        /// Returns if two page infos are not equal
        /// </summary>
        /// <param name="left"></param>
        /// <param name="right"></param>
        /// <returns></returns>
        public static bool operator !=(PageLayoutInfo left, PageLayoutInfo right)
        {
            return !Equals(left, right);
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
            // An exact type check keeps a derived class from comparing equal to its base class, so
            // equality stays symmetric.
            if (obj.GetType() != GetType())
            {
                return false;
            }
            return Equals((PageLayoutInfo)obj);
        }

        public override int GetHashCode()
        {
            // The hash is built from the same four values that Equals compares.
            return (((int)_pageOrientation * 31 + (int)_groupType) * 31 + (int)_layout) * 31 + _chartsPerPage;
        }

        public bool Equals(PageLayoutInfo other)
        {
            if (null == other)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Every field is a value type, so comparing the four fields makes up the whole value
            // comparison.
            return _pageOrientation == other._pageOrientation &&
                _groupType == other._groupType &&
                _layout == other._layout &&
                _chartsPerPage == other._chartsPerPage;
        }

        #endregion
    }

    /// <summary>
    /// Describes the heading footer information for a page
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
    [JsonObject(MemberSerialization.OptIn)]
    public class HeadingInfo : IEquatable<HeadingInfo>
    {
        /// <summary>
        /// Possible heading alignments
        /// </summary>
        public enum Position
        {
            Left = 0,
            Center,
            Right,
        }

        /// <summary>
        /// Positions with no text are absent from the map rather than held as empty strings; the
        /// Left, Center and Right setters keep that rule.
        /// </summary>
        private System.Collections.Generic.Dictionary<Position, string> _headings = new System.Collections.Generic.Dictionary<Position, string>();

        /// <summary>
        /// Each position maps to a string
        /// </summary>
        /// <remarks>
        /// Potential candidate for exposure to json libraries,  some headings might not be populated.
        /// </remarks>
        public System.Collections.Generic.IDictionary<Position, string> Headings
        {
            get
            {
                return _headings;
            }
            set
            {
                if(null == value)
                {
                    throw new ArgumentNullException("value");
                }
                // The incoming map is copied, so later changes by the caller do not reach this
                // heading, and this heading's changes do not reach the caller.
                _headings = new System.Collections.Generic.Dictionary<Position, string>(value);
            }
        }

        /// <summary>
        /// The font to apply to all the headings
        /// </summary>
        [JsonProperty("FontInfo")]
        public FontInfo FontInfo {get;set;}

        /// <summary>
        /// The heading text that is left aligned
        /// </summary>
        [JsonProperty("Left")]
        public string Left
        {
            get 
            {
                string value;
                // A missing position reads back as an empty string, never null.
                return !Headings.TryGetValue(Position.Left, out value) ? string.Empty : value;
            }
            set
            {
                // Null or empty text removes the entry, so equality and the entry count stay the
                // same whether a side was cleared or never set.
                if(string.IsNullOrEmpty(value))
                {
                    Headings.Remove(Position.Left);
                }
                else
                {
                    Headings[Position.Left] = value;
                }
            }
        }

        /// <summary>
        /// The heading text that is center aligned
        /// </summary>
        [JsonProperty("Center")]
        public string Center
        {
            get
            {
                string value;
                return !Headings.TryGetValue(Position.Center, out value) ? string.Empty : value;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    Headings.Remove(Position.Center);
                }
                else
                {
                    Headings[Position.Center] = value;
                }
            }
        }

        /// <summary>
        /// The heading text that is right aligned
        /// </summary>
        [JsonProperty("Right")]
        public string Right
        {
            get
            {
                string value;
                return !Headings.TryGetValue(Position.Right, out value) ? string.Empty : value;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    Headings.Remove(Position.Right);
                }
                else
                {
                    Headings[Position.Right] = value;
                }
            }
        }

        /// <summary>
        /// Returns a deep copy of the specified heading info
        /// </summary>
        /// <param name="info"></param>
        /// <returns></returns>
        public static HeadingInfo DeepCopy(HeadingInfo info)
        {
            if (null == info)
            {
                return null;
            }

            //NOTE - Dictionary ctor makes a copy
            return new HeadingInfo {
                FontInfo = FontInfo.DeepCopy(info.FontInfo),
                Headings = info.Headings
            };
        }

        public HeadingInfo()
        {
            // The default font is Times New Roman at the FontInfo defaults of size 12, normal
            // weight and black.
            FontInfo = new FontInfo(new System.Windows.Media.FontFamily("Times New Roman"));
        }

        public bool Equals([CanBeNull]HeadingInfo other)
        {
            if (null == other)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Equal counts together with an empty Except mean both maps hold the same position and
            // text pairs, whatever the order.
            return FontInfo.Equals(other.FontInfo) &&
                   Headings.Count == other.Headings.Count &&
                   !Headings.Except(other.Headings).Any();
        }

        public override bool Equals(object other)
        {
            if (null == other)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (GetType() != other.GetType())
            {
                return false;
            }

            return Equals((HeadingInfo) other);
        }

        public override int GetHashCode()
        {
            // The hash uses the font alone, which Equals compares, so equal headings share it.
            return FontInfo != null ? FontInfo.GetHashCode() : 0;
        }

        public override string ToString()
        {
            System.Diagnostics.Contracts.Contract.Ensures(System.Diagnostics.Contracts.Contract.Result<string>() != null);
            var sb = new System.Text.StringBuilder();
            sb.AppendLine("Headings:");
            foreach (var kvp in Headings)
            {
                sb.AppendFormat("{0}: {1}{2}", kvp.Key.ToString(), kvp.Value, Environment.NewLine);
            }
            sb.AppendLine("Font Info:");
            sb.AppendLine(FontInfo.ToString());
            return sb.ToString();
        }
    }

    /// <summary>
    /// Describes extra options for what looks like to be a batch chart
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
    [JsonObject(MemberSerialization.OptIn)]
    public class BatchOptions : IEquatable<BatchOptions>
    {
        private PageLayoutInfo _pageLayout = new PageLayoutInfo();

        /// <summary>
        /// Describes the way pages are layed out
        /// </summary>
        [JsonProperty("PageLayout")]
        public PageLayoutInfo PageLayout
        {
            get { return _pageLayout; }
            set { _pageLayout = value; }
        }

        private HeadingInfo _pageTitle = new HeadingInfo();

        /// <summary>
        /// Describes the page title of pages
        /// </summary>
        [JsonProperty("PageTitle")]
        public HeadingInfo PageTitle
        {
            get { return _pageTitle; }
            set { _pageTitle = value; }
        }

        private HeadingInfo _pageHeader = new HeadingInfo();

        /// <summary>
        /// Describes the heading header for pages
        /// </summary>
        [JsonProperty("PageHeader")]
        public HeadingInfo PageHeader
        {
            get { return _pageHeader; }
            set { _pageHeader = value; }
        }

        private HeadingInfo _pageFooter = new HeadingInfo();

        /// <summary>
        /// Describes the heading footer for pages
        /// </summary>
        [JsonProperty("PageFooter")]
        public HeadingInfo PageFooter
        {
            get { return _pageFooter; }
            set { _pageFooter = value; }
        }

        /// <summary>
        /// Describes the margins for pages
        /// </summary>
        [JsonProperty("PageMargin")]
        public PageMarginInfo PageMargin {get;set;}

        private System.Collections.Generic.List<string> _tickers = new System.Collections.Generic.List<string>();

        /// <summary>
        /// Describes the tickers for the overlay
        /// </summary>
        [JsonProperty("Tickers")]
        public System.Collections.Generic.IEnumerable<string> Tickers
        {
            get { return _tickers; }
            set { _tickers = new System.Collections.Generic.List<string>(value); }
        }

        /// <summary>
        /// Describes the location of a styleset user Gui (.sgg file)
        /// </summary>
        [JsonProperty("StylesetGuiPath")]
        public IO.FilePathInfo StylesetGuiPathInfo { get; set; }

        /// <summary>
        /// Returns a batch option with the same values as the specifed by the options argument
        /// </summary>
        /// <param name="options"></param>
        /// <returns></returns>
        public static BatchOptions DeepCopy(BatchOptions options)
        {
            //NOTE - With uses the members of the options,  so that is a deep copy
            return options.With(null, null, null, null, null, null, null);
        }

        public BatchOptions ()
        {
            StylesetGuiPathInfo = IO.FilePathInfo.Empty;
            PageMargin = new PageMarginInfo ();
        }

        /// <summary>
        /// Returns a batch options with the specified properties updated.
        /// </summary>
        /// <param name="pageLayout">The new page layout, or null for unchanged</param>
        /// <param name="pageTitle">The new page title, or null for unchanged</param>
        /// <param name="pageHeader">The new page header, or null for unchanged</param>
        /// <param name="pageFooter">The new page footer, or null for unchanged</param>
        /// <param name="pageMargin">The new page margin, or null for unchanged</param>
        /// <param name="tickers">The new set of tickers, or null for unchanged</param>
        /// <param name="stylesetGuiFilePath">The new styleset user Gui path, or null for unchanged</param>
        /// <returns></returns>
        public BatchOptions With(
            [CanBeNull] PageLayoutInfo pageLayout = null, 
            [CanBeNull] HeadingInfo pageTitle = null, 
            [CanBeNull] HeadingInfo pageHeader = null, 
            [CanBeNull] HeadingInfo pageFooter = null, 
            [CanBeNull]PageMarginInfo pageMargin = null,
            [CanBeNull] System.Collections.Generic.IEnumerable<string> tickers = null,
            [CanBeNull] IO.FilePathInfo? stylesetGuiFilePath = null)
        {
            // Any argument left null is replaced by a copy of this instance's value, so the result
            // shares no mutable reference with this instance. StylesetGuiPathInfo is a nullable
            // value type, so it is copied directly.
            return new BatchOptions
            {
                PageLayout = pageLayout ?? General.Util.DeepClone(_pageLayout),
                PageTitle = pageTitle ?? HeadingInfo.DeepCopy(_pageTitle),
                PageHeader = pageHeader ?? HeadingInfo.DeepCopy(_pageHeader),
                PageFooter = pageFooter ?? HeadingInfo.DeepCopy(_pageFooter),
                PageMargin = pageMargin ?? General.Util.DeepClone(PageMargin),
                Tickers = tickers != null ? tickers.ToArray() : Tickers.ToArray(),
                StylesetGuiPathInfo = stylesetGuiFilePath ?? StylesetGuiPathInfo,
            };
        }

        #region Equality operators and implementation

        /// <summary>
        /// Returns if two page infos are equal
        /// </summary>
        /// <param name="left"></param>
        /// <param name="right"></param>
        /// <returns></returns>
        public static bool operator ==(BatchOptions left, BatchOptions right)
        {
            return object.Equals(left, right);
        }

        /// <summary>
        /// Returns if two page infos are not equal
        /// </summary>
        /// <param name="left"></param>
        /// <param name="right"></param>
        /// <returns></returns>
        public static bool operator !=(BatchOptions left, BatchOptions right)
        {
            return !Equals(left, right);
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
            return Equals((BatchOptions)obj);
        }

        public override int GetHashCode()
        {
            // The hash uses the page layout alone, which Equals compares, so equal options share it.
            return _pageLayout != null ? _pageLayout.GetHashCode() : 0;
        }

        public bool Equals(BatchOptions other)
        {
            if (null == other)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Tickers are compared in order, so the same tickers in a different order make the
            // options unequal.
            return _pageLayout.Equals(other._pageLayout) &&
                   _pageTitle.Equals(other._pageTitle) &&
                   _pageHeader.Equals(other._pageHeader) &&
                   _pageFooter.Equals(other._pageFooter) &&
                   _tickers.SequenceEqual(other._tickers) &&
                   PageMargin.Equals(other.PageMargin) &&
                   StylesetGuiPathInfo.Equals(other.StylesetGuiPathInfo);
        }
        #endregion
    }
}
