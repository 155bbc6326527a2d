namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// TextEffectFormat
    /// </summary>
    public partial class TextEffectFormat {

        /// <summary>
        /// FontBold
        /// </summary>
        public Boolean? FontBold { get; set; }
        /// <summary>
        /// FontItalic
        /// </summary>
        public Boolean? FontItalic { get; set; }
        /// <summary>
        /// Tracking
        /// </summary>
        public Single? Tracking { get; set; }
        /// <summary>
        /// RotatedChars
        /// </summary>
        public Boolean? RotatedChars { get; set; }
        /// <summary>
        /// NormalizedHeight
        /// </summary>
        public Boolean? NormalizedHeight { get; set; }
        /// <summary>
        /// KernedPairs
        /// </summary>
        public Boolean? KernedPairs { get; set; }
        /// <summary>
        /// FontSize
        /// </summary>
        public Single? FontSize { get; set; }
        /// <summary>
        /// FontName
        /// </summary>
        public String FontName { get; set; }
    }
}
