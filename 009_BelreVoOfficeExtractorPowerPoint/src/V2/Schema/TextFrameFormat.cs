/*
 * Text frame layout: autosize mode, four margins, orientation, vertical anchor, word wrap, and a
 * bounding rectangle given by BoundLeft, BoundTop, BoundWidth and BoundHeight.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using wapp = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
    using wappEnums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class TextFrameFormat
    {
        public wappEnums.AutoSize? AutoSize { get; set; }
        public float? MarginBottom { get; set; }
        public float? MarginLeft { get; set; }
        public float? MarginRight { get; set; }
        public float? MarginTop { get; set; }
        public wappEnums.TextOrientation? Orientation { get; set; }
        public wappEnums.VerticalAnchor? VerticalAnchor { get; set; }
        public bool? WordWrap { get; set; }
        /// <summary>
        /// The Bound values are separate from the margins; nothing here computes one from the
        /// other.
        /// </summary>
        public float? BoundLeft { get; set; }
        public float? BoundTop { get; set; }
        public float? BoundHeight { get; set; }
        public float? BoundWidth { get; set; }
    }
}
