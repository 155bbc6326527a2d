/*
 * Translates a PowerPoint interop slide layout value into the extractor's own Core schema layout
 * enum, so code built on the Core schema does not have to work with the Office interop types. The
 * work is a single stateless switch: each listed interop layout returns one Core member, and any
 * value the switch does not list falls through to Unknown. Nothing is cached or shared between
 * calls, so the method needs no call order and can be called once for each slide as it is read.
 */
using Core = BelreVo.OfficeExtractor.PowerPoint.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    using Interop = Microsoft.Office.Interop.PowerPoint;
    /// <summary>
    /// Holds no fields, so every result depends only on the argument passed in.
    /// </summary>
    internal static class SlideEnumConverter
    {
        /// <summary>
        /// Maps one interop layout to its Core counterpart by member name. The Core names are not
        /// always the interop names without the prefix: for example, ppLayoutOrgchart returns
        /// OrganizationChart and ppLayoutTextAndClipart returns TextAndClip.
        /// </summary>
        internal static Core.Schema.Enums.SlideLayoutType ConvertSlideLayoutType(Interop.PpSlideLayout interopLayout)
        {
            // Matching is by enum member, not by underlying number, so the Core enum's numbering
            // can differ from the interop numbering without changing any result here.
            switch (interopLayout)
            {
                // Mixed gets its own Core member instead of falling to Unknown, so a caller can
                // tell a mixed-layout value apart from one this switch does not list.
                case Interop.PpSlideLayout.ppLayoutMixed:
                    return Core.Schema.Enums.SlideLayoutType.Mixed;
                case Interop.PpSlideLayout.ppLayoutTitle:
                    return Core.Schema.Enums.SlideLayoutType.Title;
                case Interop.PpSlideLayout.ppLayoutText:
                    return Core.Schema.Enums.SlideLayoutType.Text;
                case Interop.PpSlideLayout.ppLayoutTwoColumnText:
                    return Core.Schema.Enums.SlideLayoutType.TwoColumnText;
                case Interop.PpSlideLayout.ppLayoutTable:
                    return Core.Schema.Enums.SlideLayoutType.Table;
                case Interop.PpSlideLayout.ppLayoutTextAndChart:
                    return Core.Schema.Enums.SlideLayoutType.TextAndChart;
                case Interop.PpSlideLayout.ppLayoutChartAndText:
                    return Core.Schema.Enums.SlideLayoutType.ChartAndText;
                // The Core member spells the name out in full (OrganizationChart), so code that
                // searches for an Orgchart name on the Core side will not find it.
                case Interop.PpSlideLayout.ppLayoutOrgchart:
                    return Core.Schema.Enums.SlideLayoutType.OrganizationChart;
                case Interop.PpSlideLayout.ppLayoutChart:
                    return Core.Schema.Enums.SlideLayoutType.Chart;
                // Clipart becomes Clip in the Core name here and in the next case, but
                // ppLayoutClipArtAndVerticalText further down keeps ClipArt in its Core name.
                case Interop.PpSlideLayout.ppLayoutTextAndClipart:
                    return Core.Schema.Enums.SlideLayoutType.TextAndClip;
                case Interop.PpSlideLayout.ppLayoutClipartAndText:
                    return Core.Schema.Enums.SlideLayoutType.ClipAndText;
                case Interop.PpSlideLayout.ppLayoutTitleOnly:
                    return Core.Schema.Enums.SlideLayoutType.TitleOnly;
                case Interop.PpSlideLayout.ppLayoutBlank:
                    return Core.Schema.Enums.SlideLayoutType.Blank;
                case Interop.PpSlideLayout.ppLayoutTextAndObject:
                    return Core.Schema.Enums.SlideLayoutType.TextAndObject;
                case Interop.PpSlideLayout.ppLayoutObjectAndText:
                    return Core.Schema.Enums.SlideLayoutType.ObjectAndText;
                case Interop.PpSlideLayout.ppLayoutLargeObject:
                    return Core.Schema.Enums.SlideLayoutType.LargeObject;
                case Interop.PpSlideLayout.ppLayoutObject:
                    return Core.Schema.Enums.SlideLayoutType.Object;
                case Interop.PpSlideLayout.ppLayoutTextAndMediaClip:
                    return Core.Schema.Enums.SlideLayoutType.TextAndMediaClip;
                case Interop.PpSlideLayout.ppLayoutMediaClipAndText:
                    return Core.Schema.Enums.SlideLayoutType.MediaClipAndText;
                case Interop.PpSlideLayout.ppLayoutObjectOverText:
                    return Core.Schema.Enums.SlideLayoutType.ObjectOverText;
                case Interop.PpSlideLayout.ppLayoutTextOverObject:
                    return Core.Schema.Enums.SlideLayoutType.TextOverObject;
                case Interop.PpSlideLayout.ppLayoutTextAndTwoObjects:
                    return Core.Schema.Enums.SlideLayoutType.TextAndTwoObjects;
                case Interop.PpSlideLayout.ppLayoutTwoObjectsAndText:
                    return Core.Schema.Enums.SlideLayoutType.TwoObjectsAndText;
                case Interop.PpSlideLayout.ppLayoutTwoObjectsOverText:
                    return Core.Schema.Enums.SlideLayoutType.TwoObjectsOverText;
                case Interop.PpSlideLayout.ppLayoutFourObjects:
                    return Core.Schema.Enums.SlideLayoutType.FourObjects;
                case Interop.PpSlideLayout.ppLayoutVerticalText:
                    return Core.Schema.Enums.SlideLayoutType.VerticalText;
                case Interop.PpSlideLayout.ppLayoutClipArtAndVerticalText:
                    return Core.Schema.Enums.SlideLayoutType.ClipArtAndVerticalText;
                case Interop.PpSlideLayout.ppLayoutVerticalTitleAndText:
                    return Core.Schema.Enums.SlideLayoutType.VerticalTitleAndText;
                case Interop.PpSlideLayout.ppLayoutVerticalTitleAndTextOverChart:
                    return Core.Schema.Enums.SlideLayoutType.VerticalTitleAndTextOverChart;
                case Interop.PpSlideLayout.ppLayoutTwoObjects:
                    return Core.Schema.Enums.SlideLayoutType.TwoObjects;
                case Interop.PpSlideLayout.ppLayoutObjectAndTwoObjects:
                    return Core.Schema.Enums.SlideLayoutType.ObjectAndTwoObjects;
                case Interop.PpSlideLayout.ppLayoutTwoObjectsAndObject:
                    return Core.Schema.Enums.SlideLayoutType.TwoObjectsAndObject;
                // Custom is mapped to its own member rather than treated as unknown, so custom
                // layouts stay distinguishable from unlisted values.
                case Interop.PpSlideLayout.ppLayoutCustom:
                    return Core.Schema.Enums.SlideLayoutType.Custom;
                case Interop.PpSlideLayout.ppLayoutSectionHeader:
                    return Core.Schema.Enums.SlideLayoutType.SectionHeader;
                case Interop.PpSlideLayout.ppLayoutComparison:
                    return Core.Schema.Enums.SlideLayoutType.Comparison;
                case Interop.PpSlideLayout.ppLayoutContentWithCaption:
                    return Core.Schema.Enums.SlideLayoutType.ContentWithCaption;
                case Interop.PpSlideLayout.ppLayoutPictureWithCaption:
                    return Core.Schema.Enums.SlideLayoutType.PictureWithCaption;
                // Any value not listed above returns Unknown instead of throwing. This includes an
                // integer cast to PpSlideLayout that names no member. A layout later added to the
                // interop enum also yields Unknown until it gets its own case.
                default:
                    return Core.Schema.Enums.SlideLayoutType.Unknown;
            }
        }
    }
}
