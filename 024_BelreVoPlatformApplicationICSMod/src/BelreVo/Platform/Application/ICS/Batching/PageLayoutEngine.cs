/*
 * Computes, for one page of a batch print, where each chart rectangle and each header, footer and
 * title text block sit inside the page's imageable area. The constructor does all the work in a
 * fixed order. It builds a FormattedText for each non-empty heading and reads the header and title
 * heights from them. From those heights it derives the vertical margins, places the heading
 * blocks, and then picks a chart arrangement from the charts-per-page count, the orientation and
 * the layout letter, appending one Rect per chart. Callers read the results through HeaderBlocks,
 * FooterBlocks, TitleBlocks and GetPayloadRects, and a nested static table answers which counts,
 * orientations and layout letters exist.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;


namespace BelreVo.Platform.Application.ICS.Batching
{
    /// <summary>
    /// An instance is bound to one page number and page count, which feed the page tokens in the
    /// headings. Every result is fixed once the constructor returns, because the layout members
    /// have no public setters.
    /// </summary>
    public class PageLayoutEngine
    {
        /// <summary>
        /// space between charts
        /// </summary>
        private double _chartPadding;

        #region layout vars

        // Hardcoded title margin.
        private const double XMarginValue = 25;

        /// <summary>
        /// Used as the top offset for charts when a title exists. Because it adds the header height
        /// even when that height is zero, a title-only page gets a title height plus 15.
        /// </summary>
        private double YMarginValue; // Y margin include header height, title height, and static padding
        /// <summary>
        /// Static gap added once to each vertical margin. Example: a header 12 high and a title 16
        /// high give YMarginValue 12 + 16 + 15 = 43 and YHeadersMargin 12 + 15 = 27.
        /// </summary>
        private const double _yMarginPaddingValue = 15;
        /// <summary>
        /// Used as the top offset when a header exists but no title. It is also subtracted from the
        /// chart height for the footer band, so the footer reserves header height plus 15.
        /// </summary>
        private double YHeadersMargin; // include header height and static padding
        /// <summary>
        /// Applied on both sides: twice in every width calculation and twice in every height
        /// calculation, and once as the starting X and as part of the starting Y.
        /// </summary>
        private const double PageEdgePadding = 20; // space between charts and page Edge

        // Payload heights per headers
        private double _headerTextHeight;
        /// <summary>
        /// Zero when no title text is present, which removes the title from YMarginValue.
        /// </summary>
        private double _titleTextHeight;

        /// <summary>
        /// Only PageImageableArea's Width and Height are read. All X and Y values produced here are
        /// measured from that area's top-left corner.
        /// </summary>
        private PageSetupInfo PageInfo { get; set; }
        /// <summary>
        /// Supplies the chart spacing, the three HeadingInfo objects with their fonts, and the
        /// charts-per-page, orientation and layout letter that drive GeneratePageLayout.
        /// </summary>
        private BatchOptions BatchOptions { get; set; }

        #region headers/footers/titles

        /// <summary>
        /// Keyed by heading position. Block creation only looks up Left, Right and Center, so text
        /// stored under any other position is measured but not placed.
        /// </summary>
        System.Collections.Generic.IDictionary<HeadingInfo.Position, FormattedText> Headers
        {
            get;
            set;
        }
        /// <summary>
        /// An empty dictionary means every header string was null or empty, and then no vertical
        /// space is reserved for the header. Reading this before InitHeadings has run would throw
        /// on the null dictionary.
        /// </summary>
        private bool IsHeaderPresent { get { return Headers.Count > 0; } }

        /// <summary>
        /// Built the same way as Headers. Its presence only changes the available chart height; the
        /// footer's own text height is not read.
        /// </summary>
        System.Collections.Generic.IDictionary<HeadingInfo.Position, FormattedText> Footers
        {
            get;
            set;
        }
        private bool IsFooterPresent { get { return Footers.Count > 0; } }

        /// <summary>
        /// Title texts per position. Presence moves the charts down by YMarginValue instead of
        /// YHeadersMargin.
        /// </summary>
        System.Collections.Generic.IDictionary<HeadingInfo.Position, FormattedText> Titles
        {
            get;
            set;
        }
        private bool IsTitlePresent { get { return Titles.Count > 0; } }

        /// <summary>
        /// Creates one FormattedText per non-empty heading string, keyed by its position. All
        /// positions share the heading's family, weight and size with normal style and stretch,
        /// drawn in black. Flow direction follows the current culture's right-to-left flag. Page
        /// tokens are resolved through FormatHeadingText using PageNumber and PageCount, so those
        /// must be set before this runs.
        /// </summary>
        private IDictionary<HeadingInfo.Position, FormattedText> CreateHeadingFormattedTexts(HeadingInfo heading)
        {
            var fTexts = new Dictionary<HeadingInfo.Position, FormattedText>();
            foreach (var h in heading.Headings)
            {
                var item = h.Value;
                // Null or empty strings produce no entry, so that position is simply absent from
                // the result rather than an empty block.
                if (!string.IsNullOrEmpty(item))
                {
                    // The text is formatted before measuring, so Width and Height reflect the
                    // substituted page number or date, not the raw token.
                    fTexts[h.Key] = new FormattedText(FormatHeadingText(item, PageNumber, this.PageCount),
                                                        System.Globalization.CultureInfo.CurrentCulture,
                                                        (System.Globalization.CultureInfo.CurrentCulture.TextInfo.IsRightToLeft) ?
                                                            FlowDirection.RightToLeft : FlowDirection.LeftToRight,
                                                        new Typeface(heading.FontInfo.Family, FontStyles.Normal,
                                                                     heading.FontInfo.Weight, FontStretches.Normal),
                                                        heading.FontInfo.Size,
                                                        Brushes.Black);
                }
            }
            return fTexts;
        }
        /// <summary>
        /// Must run before the heading heights are read in the constructor, and before
        /// GenerateHeadingLayout, which reads these dictionaries.
        /// </summary>
        private void InitHeadings()
        {
            Headers = CreateHeadingFormattedTexts(BatchOptions.PageHeader);
            Footers = CreateHeadingFormattedTexts(BatchOptions.PageFooter);
            Titles = CreateHeadingFormattedTexts(BatchOptions.PageTitle);
        }

        #endregion

        #endregion

        /// <summary>
        /// Passed into heading text as the total for the "Page &amp;p of &amp;#" token; it is not
        /// validated.
        /// </summary>
        public int PageCount { get; private set; }
        /// <summary>
        /// Substituted for the page token in headings; it does not affect chart placement.
        /// </summary>
        public int PageNumber { get; private set; }

        // List of payload rects
        List<Rect> PayloadRects { get; set; }

        /// <summary>
        /// Holds up to three blocks, in Left, Right, Center order, each only when that position has
        /// text. All blocks share the same Y value.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<FormattedTextBlock> HeaderBlocks
        {
            get;
            private set;
        }
        /// <summary>
        /// Footer blocks placed near the bottom of the imageable area; see GenerateHeadingLayout
        /// for the Y value.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<FormattedTextBlock> FooterBlocks
        {
            get;
            private set;
        }
        /// <summary>
        /// Title blocks placed just below the header band, or at the top when there is no header.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<FormattedTextBlock> TitleBlocks
        {
            get;
            private set;
        }

        /// <summary>
        /// Throws ArgumentNullException for a null batchOptions or pageInfo; pageNumber and
        /// pageCount are taken as given. An unsupported charts-per-page value makes the constructor
        /// throw NotImplementedException through GeneratePageLayout.
        /// </summary>
        public PageLayoutEngine(BatchOptions batchOptions, PageSetupInfo pageInfo, int pageNumber, int pageCount)
        {
            if (null == batchOptions)
                throw new ArgumentNullException("batchOptions");

            if (null == pageInfo)
                throw new ArgumentNullException("pageInfo");

            // The spacing is read once here and used for every gap between charts, both horizontal
            // and vertical.
            _chartPadding = batchOptions.PageMargin.ChartSpacing;
            this.BatchOptions = batchOptions;
            this.PageInfo = pageInfo;

            // Page number and count are assigned before InitHeadings because heading formatting
            // reads them.
            this.PageNumber = pageNumber;
            this.PageCount = pageCount;

            // The list must exist before GeneratePageLayout appends to it.
            PayloadRects = new List<Rect>();

            // Headings are built first because the margin values below and both layout passes
            // depend on their presence and heights.
            InitHeadings();
            // Create Heading Formatted strings and record its heights
            // We only care about one rectangle as the same margins would be used
           this._headerTextHeight 
               = IsHeaderPresent ? Headers.First().Value.Height : 0;

           // Only one entry's height is read from each dictionary, so all positions of a heading
           // share one band height. An absent heading contributes zero.
           this._titleTextHeight
              = IsTitlePresent ? Titles.First().Value.Height : 0;

            // Recalculate offsets of the payload based upon the Header,Title,Footers sizes.
            // Total Height = Header Height + Title Height + Additional static padding                     
           this.YMarginValue = _headerTextHeight + _titleTextHeight + _yMarginPaddingValue;
            
            // Header margin =  Header height + static padding;
            this.YHeadersMargin = _headerTextHeight + _yMarginPaddingValue;
       

            // generate the Heading Layout
            GenerateHeadingLayout();



            // Generate the layout
            GeneratePageLayout();
        }

        /// <summary>
        /// Returns each charts-per-page count that has an entry for the orientation in the static
        /// table. From that table, portrait yields 1 through 10, and landscape yields 1 through 9
        /// plus 12, 16, 20 and 24.
        /// </summary>
        public static IEnumerable<int> GetSupportedChartsPerPage(PageLayoutInfo.PageOrientationType pageOrientation)
        {
            return SupportedPageLayoutInfo.GetChartsPerPages(pageOrientation);
        }

        /// <summary>
        /// Returns the layout letters for the count and orientation, or an empty sequence when
        /// either is not in the table.
        /// </summary>
        public static IEnumerable<PageLayoutInfo.LayoutType> GetSupportedLayouts(int chartsPerPage, PageLayoutInfo.PageOrientationType pageOrientation)
        {
            return SupportedPageLayoutInfo.GetPageLayouts(chartsPerPage, pageOrientation);
        }

        /// <summary>
        /// Wraps the live list without copying, in the order the layout method appended the
        /// rectangles. That order is row by row, left to right.
        /// </summary>
        public System.Collections.ObjectModel.ReadOnlyCollection<Rect> GetPayloadRects()
        {
            return PayloadRects.AsReadOnly();
        }

        /// <summary>
        /// All blocks share origin.Y. Origin is a Point struct, so changing its X here does not
        /// affect the caller, but each change carries into the blocks added later in this call.
        /// Center is placed after Right so it can subtract the right text's width. Example:
        /// imageable width 800, left text 100 and right text 120 give Right X = 800 − 120 − 25 =
        /// 655 and Center X = 100 + (800 − 100 − 120 − 50) / 2 = 365.
        /// </summary>
        private List<FormattedTextBlock> CreateHeaingFormattedTextBlocks(
            System.Collections.Generic.IDictionary<HeadingInfo.Position, FormattedText> headings,
            Point origin, FontInfo fontInfo)
        {
            var blocks = new List<FormattedTextBlock>();
            //We need to move the text based on the width of the text

            // left aligned item (Left heading goes as soon as we have it)
            double leftWidth = 0;
            // Reused as the out target for each of the three lookups.
            FormattedText txt;
            if (headings.TryGetValue(HeadingInfo.Position.Left, out txt))
            {
                // Left width is kept as zero when there is no left text, so Center then starts
                // further left.
                leftWidth = txt.Width;
                blocks.Add(new FormattedTextBlock
                {
                    Origin = origin,
                    Text = txt,
                    Font = fontInfo
                });
            }

            // right side
            // NOTE: Evaluating right side before center side and then decreasing the imageable width for center side by right side height as well. (as we don't want collision).

            double rightWidth = 0;
            // The right text is right-aligned by subtracting its own width and the 25 margin from
            // the imageable width.
            if (headings.TryGetValue(HeadingInfo.Position.Right, out txt))
            {
                rightWidth = txt.Width;

                // Right give specified X position minus the text width. 
                origin.X = PageInfo.PageImageableArea.Width - rightWidth - XMarginValue;
                blocks.Add(new FormattedTextBlock
                {
                    Origin = origin,
                    Text = txt,
                    Font = fontInfo
                });
            }

            // Center (Fill the left-over)
            if (headings.TryGetValue(HeadingInfo.Position.Center, out txt))
            {
                // Fixed allowance subtracted from the leftover width before halving; the center
                // text's own width is not part of the calculation.
                double literalWidth = 50; // Fixed width between head and remaining center text.
                // Center gets what’s left over (split the middle chunk of width to align it in the middle
                double centerWidth = (PageInfo.PageImageableArea.Width - leftWidth - rightWidth - literalWidth) / 2;
                // X is measured from zero, not from XMarginValue, because leftWidth alone is the
                // offset.
                origin.X = leftWidth + centerWidth;
                blocks.Add(new FormattedTextBlock
                {
                    Origin = origin,
                    Text = txt,
                    Font = fontInfo
                });
            }
            return blocks;
        }

        /// <summary>
        /// Places the three heading bands at fixed X = 25. Header Y = YHeadersMargin − header
        /// height, which always equals 15. Title Y is header height + 15 when a header exists and 0
        /// otherwise. Example: header 12 and title 16 give header Y 15 and title Y 43 − 16 − 0 =
        /// 27.
        /// </summary>
        private void GenerateHeadingLayout()
        {

           //Absolute Position at 0 Point (as this is not rotated)                        
            var headerPoint = new Point(XMarginValue,  YHeadersMargin - _headerTextHeight);
            // Header fonts are passed along so each block carries the font it was measured with.
            this.HeaderBlocks = CreateHeaingFormattedTextBlocks(Headers, headerPoint, 
                this.BatchOptions.PageHeader.FontInfo).AsReadOnly();

             // Absolute position at the image area height and _yMarginPaddingValue less then height 
            //(left-bottom edge) relative to left-bottom point
            var footerPoint = new Point(XMarginValue, PageInfo.PageImageableArea.Height - _headerTextHeight - _yMarginPaddingValue);
            // Footer Y is the imageable height less the header text height and 15. Example: height
            // 1000 with a header 12 high gives 973.
            this.FooterBlocks = CreateHeaingFormattedTextBlocks(Footers, 
                footerPoint,
                this.BatchOptions.PageFooter.FontInfo).AsReadOnly();
            
            // Title has moved Y value height based upon presence of header

            //Rotated 0 point  = Left -bottom of the image area. (can't start at 0)
            var titlePoint = new Point(XMarginValue, YMarginValue - _titleTextHeight - (IsHeaderPresent ? 0 : _yMarginPaddingValue));
            // Title blocks use the title font and the Y computed from the header's presence.
            this.TitleBlocks = CreateHeaingFormattedTextBlocks(Titles, titlePoint,
                this.BatchOptions.PageTitle.FontInfo).AsReadOnly();
        }

        /// <summary>
        /// Dispatches on charts per page. Only 1–10, 12, 16, 20 and 24 are handled; any other count
        /// throws NotImplementedException. Inside each DealWith method an orientation and letter
        /// pair that matches no branch adds nothing, leaving PayloadRects empty without an error.
        /// </summary>
        private void GeneratePageLayout()
        {
            int cpp = BatchOptions.PageLayout.ChartsPerPage;
            switch (cpp)
            {
                case 1:
                    DealWith1Chart();
                    break;
                case 2:
                    DealWith2Charts();
                    break;
                case 3:
                    DealWith3Charts();
                    break;
                case 4:
                    DealWith4Charts();
                    break;
                case 5:
                    DealWith5Charts();
                    break;
                case 6:
                    DealWith6Charts();
                    break;
                case 7:
                    DealWith7Charts();
                    break;
                case 8:
                    DealWith8Charts();
                    break;
                case 9:
                    DealWith9Charts();
                    break;
                case 10:
                    DealWith10Charts();
                    break;
                case 12:
                    DealWith12Charts();
                    break;
                case 16:
                    DealWith16Charts();
                    break;
                case 20:
                    DealWith20Charts();
                    break;
                case 24:
                    DealWith24Charts();
                    break;
                default:
                    // The message includes the rejected count so the unsupported configuration can
                    // be identified.
                    throw new NotImplementedException(string.Format("Unsupported charts per page. CPP: {0}", cpp));
            }
        }

        #region static class SupportedPageLayoutInfo

        /// <summary>
        /// Static capability table: charts per page maps to the allowed orientations, and each
        /// orientation maps to the allowed layout letters. It is only used for the two public
        /// queries and does not drive GeneratePageLayout, so both must be edited together when a
        /// layout is added.
        /// </summary>
        static class SupportedPageLayoutInfo
        {
            /// <summary>
            /// Per-count entry holding the orientations it supports.
            /// </summary>
            class ChartsPerPageInfo
            {
                public IDictionary<PageLayoutInfo.PageOrientationType, PageOrientationInfo> SupportedPageOrientations { get; set; }

                /// <summary>
                /// Returns an empty sequence for an orientation the count does not list, instead of
                /// throwing.
                /// </summary>
                public IEnumerable<PageLayoutInfo.LayoutType> GetPageLayouts(PageLayoutInfo.PageOrientationType pageOrientation)
                {
                    PageOrientationInfo poi;
                    if (!SupportedPageOrientations.TryGetValue(pageOrientation, out poi))
                        return Enumerable.Empty<PageLayoutInfo.LayoutType>();
                    return poi.SupportedPageLayouts;
                }
            }

            /// <summary>
            /// Two-level lookup: an unknown count or an unknown orientation both yield an empty
            /// sequence.
            /// </summary>
            public static IEnumerable<PageLayoutInfo.LayoutType> GetPageLayouts(int chartsPerPage, PageLayoutInfo.PageOrientationType pageOrientation)
            {
                ChartsPerPageInfo cppi;
                if (!ChartsPerPagePageInfos.TryGetValue(chartsPerPage, out cppi))
                    return Enumerable.Empty<PageLayoutInfo.LayoutType>();

                return cppi.GetPageLayouts(pageOrientation);
            }

            /// <summary>
            /// Filters the table to counts whose orientation map contains the given orientation and
            /// projects their keys. The result is lazy and re-evaluated on each enumeration.
            /// </summary>
            public static IEnumerable<int> GetChartsPerPages(PageLayoutInfo.PageOrientationType pageOrientation)
            {
                return SupportedPageLayoutInfo.ChartsPerPagePageInfos.Where((kvp) => kvp.Value.SupportedPageOrientations.ContainsKey(pageOrientation)).Select((kvp) => kvp.Key);
            }
            /// <summary>
            /// Layout letters allowed for one count and orientation pair.
            /// </summary>
            class PageOrientationInfo
            {
                public IEnumerable<PageLayoutInfo.LayoutType> SupportedPageLayouts
                {
                    get;
                    set;
                }
            }

            /// <summary>
            /// These arrays are shared by many table entries, so changing an element would change
            /// every entry that references it.
            /// </summary>
            static readonly PageLayoutInfo.LayoutType[] OneLayout = new PageLayoutInfo.LayoutType[] { PageLayoutInfo.LayoutType.A };
            static readonly PageLayoutInfo.LayoutType[] TwoLayouts = new PageLayoutInfo.LayoutType[] { PageLayoutInfo.LayoutType.A, PageLayoutInfo.LayoutType.B };
            static readonly PageLayoutInfo.LayoutType[] ThreeLayouts = new PageLayoutInfo.LayoutType[] { PageLayoutInfo.LayoutType.A, PageLayoutInfo.LayoutType.B, PageLayoutInfo.LayoutType.C };

            /// <summary>
            /// Counts 1–9 list both orientations, 10 lists portrait only, and 12, 16, 20 and 24
            /// list landscape only. Two and three charts allow A–B in portrait but A–C in
            /// landscape, and four allows A–C in both.
            /// </summary>
            static readonly Dictionary<int, ChartsPerPageInfo> ChartsPerPagePageInfos = new Dictionary<int, ChartsPerPageInfo>()
            {
                {
                    1, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },
                {
                    2, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = TwoLayouts
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = ThreeLayouts
                                    }
                            }
                        }
                    }
                },
                {
                    3, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = TwoLayouts
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = ThreeLayouts
                                    }
                            }
                        }
                    }
                },
                {
                    4, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = ThreeLayouts
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = ThreeLayouts
                                    }
                            }
                        }
                    }
                },
                {
                    5, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = TwoLayouts
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = TwoLayouts
                                    }
                            }
                        }
                    }
                },
                {
                    6, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = TwoLayouts
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = TwoLayouts
                                    }
                            }
                        }
                    }
                },
                {
                    7, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },
                {
                    8, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },
                {
                    9, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            },
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },
                {
                    10, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Portrait,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },
                {
                    12, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType, PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },
                {
                    16, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },
                {
                    20, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                },                
                {
                    24, new ChartsPerPageInfo()
                    {
                        SupportedPageOrientations = new Dictionary<PageLayoutInfo.PageOrientationType,PageOrientationInfo>()
                        {
                            {       PageLayoutInfo.PageOrientationType.Landscape,
                                    new PageOrientationInfo()
                                    {
                                        SupportedPageLayouts = OneLayout
                                    }
                            }
                        }
                    }
                }
            };
        }

        #endregion

        #region Page Layout code

        /// <summary>
        /// Anything other than Portrait is treated as landscape by the DealWith methods.
        /// </summary>
        private bool IsPageOrientationPortrait
        {
            get
            {
                return BatchOptions.PageLayout.PageOrientation == PageLayoutInfo.PageOrientationType.Portrait;
            }
        }

        /// <summary>
        /// True when layout letter A is selected; each DealWith method maps the letter to a
        /// different arrangement.
        /// </summary>
        private bool IsPageLayoutA
        {
            get
            {
                return BatchOptions.PageLayout.Layout == PageLayoutInfo.LayoutType.A;
            }
        }

        private bool IsPageLayoutB
        {
            get
            {
                return BatchOptions.PageLayout.Layout == PageLayoutInfo.LayoutType.B;
            }
        }

        private bool IsPageLayoutC
        {
            get
            {
                return BatchOptions.PageLayout.Layout == PageLayoutInfo.LayoutType.C;
            }
        }

        /// <summary>
        /// Portrait: A stacks two equal charts vertically, B makes the top chart twice as tall.
        /// Landscape: A stacks them vertically, B places them side by side, C uses the taller top
        /// chart. Portrait C adds nothing.
        /// </summary>
        private void DealWith2Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoChartsEqualVerticalStack(2);
                else if (IsPageLayoutB)
                    DoTopChartLarger(2);
            }
            else
            {
                if (IsPageLayoutA)
                    DoChartsEqualVerticalStack(2);
                else if (IsPageLayoutB)
                    DoChartsEqualHorizontalStack(2);
                else if (IsPageLayoutC)
                    DoTopChartLarger(2);
            }
        }

        /// <summary>
        /// Landscape C puts one full-width chart over a single row of two.
        /// </summary>
        private void DealWith3Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoChartsEqualVerticalStack(3);
                else if (IsPageLayoutB)
                    DoTopChartLarger(3);
            }
            else
            {
                if (IsPageLayoutA)
                    DoChartsEqualVerticalStack(3);
                else if (IsPageLayoutB)
                    DoChartsEqualHorizontalStack(3);
                else if (IsPageLayoutC)
                    DoCharts1OnTopOfNWithMRows(2, 1);
            }
        }

        /// <summary>
        /// B in either orientation is a 2 by 2 grid. Portrait C gives a taller top chart over
        /// three; landscape C puts one chart over a row of three.
        /// </summary>
        private void DealWith4Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoChartsEqualVerticalStack(4);
                else if (IsPageLayoutB)
                    DoNByMChartsEqual(2, 2);
                else if (IsPageLayoutC)
                    DoTopChartLarger(4);
            }
            else
            {
                if (IsPageLayoutA)
                    DoChartsEqualVerticalStack(4);
                else if (IsPageLayoutB)
                    DoNByMChartsEqual(2, 2);
                else if (IsPageLayoutC)
                    DoCharts1OnTopOfNWithMRows(3, 1);
            }
        }

        /// <summary>
        /// Portrait B is one top chart over two rows of two, for five in all. Landscape A is the
        /// custom left-column layout, and landscape B is one chart over a row of four.
        /// </summary>
        private void DealWith5Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoChartsEqualVerticalStack(5);
                else if (IsPageLayoutB)
                    DoCharts1OnTopOfNWithMRows(2, 2);
            }
            else
            {
                if (IsPageLayoutA)
                    DoSpecial5ChartCase();
                else if (IsPageLayoutB)
                    DoCharts1OnTopOfNWithMRows(4, 1);
            }
        }

        /// <summary>
        /// DoNByMChartsEqual takes rows first, then columns: portrait A is 3 rows by 2, landscape A
        /// is 2 rows by 3, and landscape B is 3 by 2.
        /// </summary>
        private void DealWith6Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(3, 2);
                else if (IsPageLayoutB)
                    DoChartsEqualVerticalStack(6);
            }
            else
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(2, 3);
                else if (IsPageLayoutB)
                    DoNByMChartsEqual(3, 2);
            }
        }

        /// <summary>
        /// Top chart plus rows: portrait is three rows of two, landscape is two rows of three, both
        /// totalling seven.
        /// </summary>
        private void DealWith7Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoCharts1OnTopOfNWithMRows(2, 3);
            }
            else
            {
                if (IsPageLayoutA)
                    DoCharts1OnTopOfNWithMRows(3, 2);
            }
        }

        /// <summary>
        /// Eight charts: portrait is 4 rows by 2 columns, landscape is 2 rows by 4.
        /// </summary>
        private void DealWith8Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(4, 2);
            }
            else
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(2, 4);
            }
        }

        /// <summary>
        /// Both orientations use the same 3 by 3 grid.
        /// </summary>
        private void DealWith9Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(3, 3);
            }
            else
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(3, 3);
            }
        }

        /// <summary>
        /// Only portrait A is handled: 5 rows by 2 columns.
        /// </summary>
        private void DealWith10Charts()
        {
            if (IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(5, 2);
            }
        }

        /// <summary>
        /// Landscape only, 3 rows by 4 columns; a portrait request adds nothing.
        /// </summary>
        private void DealWith12Charts()
        {
            if (!IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(3, 4);
            }
        }

        /// <summary>
        /// Landscape only, 4 by 4.
        /// </summary>
        private void DealWith16Charts()
        {
            if (!IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(4, 4);
            }
        }

        /// <summary>
        /// Landscape only, 5 rows by 4 columns.
        /// </summary>
        private void DealWith20Charts()
        {
            if (!IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(5, 4);
            }
        }

        /// <summary>
        /// Landscape only, 6 rows by 4 columns.
        /// </summary>
        private void DealWith24Charts()
        {
            if (!IsPageOrientationPortrait)
            {
                if (IsPageLayoutA)
                    DoNByMChartsEqual(6, 4);
            }
        }

        /// <summary>
        /// One rectangle covering the whole available area inside the edge padding. Orientation and
        /// layout letter are ignored here.
        /// </summary>
        private void DealWith1Chart()
        {
            double height = DoMathForChartHeight(1);
            double width = DoMathForChartWidth(1);
            double x = PageEdgePadding;
            double y = DoInitialYValueMath();

            PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
        }

        /// <summary>
        /// Full-width charts of equal height, each placed one height plus one padding below the
        /// last. Example: available height 600, padding 10 and 3 charts give (600 − 20) / 3 ≈ 193.3
        /// each, starting at y, y + 203.3 and y + 406.7.
        /// </summary>
        private void DoChartsEqualVerticalStack(int chartsPerPage)
        {
            FigureOutPageWidth();

            double height = DoMathForChartHeight(chartsPerPage);
            double width = DoMathForChartWidth(1);
            double x = PageEdgePadding;
            double y = DoInitialYValueMath();

            for (int i = 0; i < chartsPerPage; ++i)
            {
                PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
                y = y + height + _chartPadding;
            }
        }

        /// <summary>
        /// Full-height charts of equal width, side by side. Example: imageable width 800, padding
        /// 10 and 2 charts give (800 − 10 − 40) / 2 = 375, at x = 20 and x = 405.
        /// </summary>
        private void DoChartsEqualHorizontalStack(int chartsPerPage)
        {
            double width = DoMathForChartWidth(chartsPerPage);
            double height = DoMathForChartHeight(1);
            double y = DoInitialYValueMath();
            double x = PageEdgePadding;

            for (int i = 0; i < chartsPerPage; ++i)
            {
                PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
                x = x + width + _chartPadding;
            }
        }

        /// <summary>
        /// The top chart spans the full width and counts as two height units. Each bottom row
        /// counts as one unit, so there are bottomRows + 2 units in total. Example: an available
        /// height of 600, padding 10 and one bottom row give 590 × 2/3 ≈ 393.3 for the top chart
        /// and 590/3 ≈ 196.7 for the row. One padding per bottom row is removed from the height
        /// before it is split.
        /// </summary>
        private void DoCharts1OnTopOfNWithMRows(int bottomRowChartsWide, int bottomRows)
        {
            /**
             *    Top Chart Covers 2 units.
             *    Rest of the space is split among the remaining.  
             */
            double placeHolderPageHeight = FigureOutPageHeight();
            // The row charts start one padding below the tall chart, which matches the padding
            // taken out of the height for each bottom row.
            double placeHolderPageWidth = FigureOutPageWidth();

            double tallChartHeight = ((placeHolderPageHeight - _chartPadding * bottomRows) * (2.0 / (bottomRows + 2)));
            double bottomChartHeights = ((placeHolderPageHeight - _chartPadding * bottomRows) * (1.0 / (bottomRows + 2)));
            double width = DoMathForChartWidth(1);
            double x = PageEdgePadding;
            double y = DoInitialYValueMath();

            PayloadRects.Add(new Rect() { X = x, Y = y, Height = tallChartHeight, Width = width });

            // Bottom charts share the width evenly among bottomRowChartsWide columns, using the
            // same formula as the grid layouts.
            width = DoMathForChartWidth(bottomRowChartsWide);
            y = y + tallChartHeight + _chartPadding;

            // x is reset to the edge padding after each row, and y advances by one row height plus
            // padding.
            for (int j = 0; j < bottomRows; ++j)
            {
                for (int i = 0; i < bottomRowChartsWide; ++i)
                {
                    PayloadRects.Add(new Rect() { X = x, Y = y, Height = bottomChartHeights, Width = width });
                    x = x + width + _chartPadding;
                }
                y = y + bottomChartHeights + _chartPadding;
                x = PageEdgePadding;
            }
        }

        /// <summary>
        /// The first chart counts as two height units and each remaining chart as one, so
        /// chartsPerPage + 1 units share the height left after chartsPerPage − 1 gaps. Example:
        /// height 600, padding 10 and 3 charts leave 580: top 580 × 2/4 = 290, others 145 each, and
        /// 290 + 145 + 145 + 20 = 600.
        /// </summary>
        private void DoTopChartLarger(int chartsPerPage)
        {
            double placeHolderPageHeight = FigureOutPageHeight();
            double placeHolderPageWidth = FigureOutPageWidth();
            double adjustedPageHeight = placeHolderPageHeight - (_chartPadding * (chartsPerPage - 1));
            double chartHeight0 = ((adjustedPageHeight) * (2.0 / (chartsPerPage + 1)));
            double chartHeights = ((adjustedPageHeight) * (1.0 / (chartsPerPage + 1)));
            double width = DoMathForChartWidth(1);
            // The width here equals placeHolderPageWidth, so x works out to PageEdgePadding.
            double x = PageEdgePadding + (placeHolderPageWidth - width) / 2;
            // Vertical placement starts below the title or header band, the same as every other
            // layout.
            double y = DoInitialYValueMath();

            PayloadRects.Add(new Rect() { X = x, Y = y, Height = chartHeight0, Width = width });
            y = y + _chartPadding + chartHeight0;
            for (int i = 1; i < chartsPerPage; ++i)
            {
                PayloadRects.Add(new Rect() { X = x, Y = y, Height = chartHeights, Width = width });
                y = y + chartHeights + _chartPadding;
            }
        }

        /// <summary>
        /// Fills a grid row by row, left to right; chartsTall is the number of rows and chartsWide
        /// the number of columns. Example: 2 rows by 3 columns on 800 × 600 with padding 10 give
        /// width (800 − 20 − 40) / 3 ≈ 246.7 and height (600 − 10) / 2 = 295.
        /// </summary>
        private void DoNByMChartsEqual(int chartsTall, int chartsWide)
        {
            int chartsPerPage = chartsTall * chartsWide;
            double width = DoMathForChartWidth(chartsWide);
            double height = DoMathForChartHeight(chartsTall);
            double x = PageEdgePadding;
            double y = DoInitialYValueMath();
            int currChartInRow = 0;

            for (int i = 0; i < chartsPerPage; ++i)
            {
                PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
                x = x + width + _chartPadding;
                currChartInRow++;

                // After the last column the cursor wraps to the next row: y advances by height
                // plus padding and x returns to the edge.
                if (currChartInRow == chartsWide)
                {
                    y = y + height + _chartPadding;
                    x = PageEdgePadding;
                    currChartInRow = 0;
                }
            }
        }

        /// <summary>
        /// Three equal columns. The left column holds one full-height chart, and the right two
        /// columns hold a 2 by 2 grid of half-height charts. Rects are appended in this order: the
        /// tall left chart, the top middle, the top right, the bottom middle and the bottom right.
        /// </summary>
        private void DoSpecial5ChartCase()
        {
            double width = DoMathForChartWidth(3);
            double height = DoMathForChartHeight(1);
            double x = PageEdgePadding;
            double y = DoInitialYValueMath();

            PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
            height = DoMathForChartHeight(2);
            x = x + width + _chartPadding;

            PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
            x = x + width + _chartPadding;
            PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });

            // Steps back one column from the right column to the middle one before starting the
            // lower row.
            x = x - width - _chartPadding;
            y = y + height + _chartPadding;
            PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
            x = x + width + _chartPadding;
            PayloadRects.Add(new Rect() { X = x, Y = y, Height = height, Width = width });
        }

        #endregion

        #region private layout methods

        /// <summary>
        /// Equal share of the imageable width after removing both edge paddings and one padding per
        /// gap. Example: width 800, padding 10 and 4 charts give (800 − 30 − 40) / 4 = 182.5.
        /// </summary>
        private double DoMathForChartWidth(int chartsPerPage)
        {
            return ((PageInfo.PageImageableArea.Width - (_chartPadding * (chartsPerPage - 1)) - (2 * PageEdgePadding)) / chartsPerPage);
        }

        /// <summary>
        /// Equal share of the available height after one padding per gap; a count of 1 returns the
        /// full available height.
        /// </summary>
        private double DoMathForChartHeight(int chartsPerPage)
        {
            return ((FigureOutPageHeight() - (_chartPadding * (chartsPerPage - 1))) / chartsPerPage);
        }

        /// <summary>
        /// Start Y for the first chart: below the title band when a title exists, else below the
        /// header band, else just the edge padding. Example: header 12 and title 16 give 43 + 20 =
        /// 63; header only gives 27 + 20 = 47; neither gives 20.
        /// </summary>
        private double DoInitialYValueMath()
        {
            return IsTitlePresent ? YMarginValue + PageEdgePadding
                 : (IsHeaderPresent ? YHeadersMargin + PageEdgePadding : PageEdgePadding);
        }


        /// <summary>
        /// Height left for charts after the top band, the footer band and both edge paddings.
        /// Example: imageable height 1000, header 12, title 16 and a footer give 1000 − 43 − 27 −
        /// 40 = 890.
        /// </summary>
        private double FigureOutPageHeight()
        {
            double availableHeight = PageInfo.PageImageableArea.Height;
            if (IsTitlePresent)
                availableHeight -= YMarginValue;
            else if (IsHeaderPresent)
                availableHeight -= YHeadersMargin;
            if (IsFooterPresent)
                availableHeight -= YHeadersMargin;
            availableHeight -= 2 * PageEdgePadding;
            return availableHeight;
        }

        /// <summary>
        /// Imageable width less both edge paddings; chart widths are computed separately by
        /// DoMathForChartWidth.
        /// </summary>
        private double FigureOutPageWidth()
        {
            return PageInfo.PageImageableArea.Width - 2 * PageEdgePadding;
        }

        #endregion

        #region Heading Format text

        /// <summary>
        /// Substitutes tokens only when the whole heading string exactly equals one of the three
        /// patterns, matched case-sensitively. A token inside longer text is returned unchanged.
        /// "&amp;d" becomes today's date in the current culture's short date format.
        /// </summary>
        private static string FormatHeadingText(string headingText, int pageNumber, int pageCount)
        {
            switch (headingText)
            {
                case "Page &p":
                    return string.Format("Page {0}", pageNumber);
                case "Page &p of &#":
                    return string.Format("Page {0} of {1}", pageNumber, pageCount);
                case "&d":
                    return DateTime.Today.ToShortDateString();
                default:
                    return headingText;
            }
        }
        #endregion
    }
}
