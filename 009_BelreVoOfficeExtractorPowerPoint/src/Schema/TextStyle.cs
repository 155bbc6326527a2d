namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System.Collections.Generic;

    /// <summary>
    /// TextStyle
    /// </summary>
    public partial class TextStyle {

        /// <summary>
        /// Levels
        /// </summary>
        public List<TextStyleLevel> Levels { get; set; }
    }
}
