namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System;

    /// <summary>
    /// ParagraphFormat
    /// </summary>
    public partial class ParagraphFormat {

        /// <summary>
        /// Alignment
        /// </summary>
        public ParagraphAlignment? Alignment { get; set; }
        /// <summary>
        /// BaseLineAlignment
        /// </summary>
        public BaselineAlignment? BaseLineAlignment { get; set; }
        /// <summary>
        /// BulletFormat
        /// </summary>
        public BulletFormat BulletFormat { get; set; }
        /// <summary>
        /// FarEastLineBreakControl
        /// </summary>
        public Boolean? FarEastLineBreakControl { get; set; }
        /// <summary>
        /// HangingPunctuation
        /// </summary>
        public Boolean? HangingPunctuation { get; set; }
        /// <summary>
        /// LineRuleAfter
        /// </summary>
        public Boolean? LineRuleAfter { get; set; }
        /// <summary>
        /// LineRuleBefore
        /// </summary>
        public Boolean? LineRuleBefore { get; set; }
        /// <summary>
        /// LineRuleWithin
        /// </summary>
        public Boolean? LineRuleWithin { get; set; }
        /// <summary>
        /// WordWrap
        /// </summary>
        public Boolean? WordWrap { get; set; }
        /// <summary>
        /// SpaceBefore
        /// </summary>
        public Single? SpaceBefore { get; set; }
        /// <summary>
        /// SpaceWithin
        /// </summary>
        public Single? SpaceWithin { get; set; }
        /// <summary>
        /// SpaceAfter
        /// </summary>
        public Single? SpaceAfter { get; set; }
        /// <summary>
        /// TextDirection
        /// </summary>
        public TextDirection? TextDirection { get; set; }
        /// <summary>
        /// BoundLeft
        /// </summary>
        public Single? BoundLeft { get; set; }
        /// <summary>
        /// BoundTop
        /// </summary>
        public Single? BoundTop { get; set; }
        /// <summary>
        /// BoundHeight
        /// </summary>
        public Single? BoundHeight { get; set; }
        /// <summary>
        /// BoundWidth
        /// </summary>
        public Single? BoundWidth { get; set; }
        /// <summary>
        /// IndentLevel
        /// </summary>
        public Int32? IndentLevel { get; set; }
        /// <summary>
        /// FirstLineIndent
        /// </summary>
        public Single? FirstLineIndent { get; set; }
        /// <summary>
        /// LeftIndent
        /// </summary>
        public Single? LeftIndent { get; set; }
        /// <summary>
        /// RightIndent
        /// </summary>
        public Single? RightIndent { get; set; }
    }
}
