namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {
    using System;

    /// <summary>
    /// TableColumn
    /// </summary>
    public partial class TableColumn {

        /// <summary>
        /// Width
        /// </summary>
        public Single? Width { get; set; }
    }
}
