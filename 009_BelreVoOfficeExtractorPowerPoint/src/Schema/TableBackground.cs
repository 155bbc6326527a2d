namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    /// <summary>
    /// TableBackground
    /// </summary>
    public partial class TableBackground {

        /// <summary>
        /// Fill
        /// </summary>
        public FillFormat Fill { get; set; }
        /// <summary>
        /// Picture
        /// </summary>
        public PictureFormat Picture { get; set; }
        /// <summary>
        /// Reflection
        /// </summary>
        public ReflectionFormat Reflection { get; set; }
        /// <summary>
        /// Shadow
        /// </summary>
        public ShadowFormat Shadow { get; set; }
    }
}
