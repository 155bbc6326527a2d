namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    /// <summary>
    /// TextStyles
    /// </summary>
    public partial class TextStyles {

        /// <summary>
        /// Title
        /// </summary>
        public TextStyle Title { get; set; }
        /// <summary>
        /// Body
        /// </summary>
        public TextStyle Body { get; set; }
        /// <summary>
        /// Default
        /// </summary>
        public TextStyle Default { get; set; }
    }
}
