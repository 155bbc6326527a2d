namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using System.Collections.Generic;

    /// <summary>
    /// TableCell
    /// </summary>
    public partial class TableCell {

        /// <summary>
        /// Shape
        /// </summary>
        public Shape Shape { get; set; }
        /// <summary>
        /// Borders 
        /// </summary>
        public IDictionary<CellBorderType, LineFormat> Borders { get; set; }
    }
}
