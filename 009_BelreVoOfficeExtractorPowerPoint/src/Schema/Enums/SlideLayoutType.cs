/*
 * Names the layouts a slide can use. Mixed is at 0 as the value of any unset field, and Unknown is
 * last.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// Slide.Layout.
    /// </summary>
    public enum SlideLayoutType
    {
        /// <summary>
        /// Default numbering starting at 0; values are mapped by name rather than by the host's
        /// numbers.
        /// </summary>
        Mixed,
        /// <summary>
        /// Numbers follow position: Title is 1, Blank is 12 and Custom is 32. Adding a member
        /// anywhere but the end renumbers every member after it.
        /// </summary>
        Title,
        Text,
        TwoColumnText,
        Table,
        TextAndChart,
        ChartAndText,
        OrganizationChart,
        Chart,
        TextAndClip,
        ClipAndText,
        TitleOnly,
        Blank,
        TextAndObject,
        ObjectAndText,
        LargeObject,
        Object,
        TextAndMediaClip,
        MediaClipAndText,
        ObjectOverText,
        TextOverObject,
        TextAndTwoObjects,
        TwoObjectsAndText,
        TwoObjectsOverText,
        FourObjects,
        VerticalText,
        ClipArtAndVerticalText,
        VerticalTitleAndText,
        VerticalTitleAndTextOverChart,
        TwoObjects,
        ObjectAndTwoObjects,
        TwoObjectsAndObject,
        Custom,
        SectionHeader,
        Comparison,
        ContentWithCaption,
        PictureWithCaption,
        /// <summary>
        /// Unknown is 37, one past PictureWithCaption at 36.
        /// </summary>
        Unknown
    }
}
