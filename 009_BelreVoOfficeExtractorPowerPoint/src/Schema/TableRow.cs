namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {

    using System;
    using System.Collections.Generic;

    /// <summary>
    /// TableRow
    /// </summary>
    public partial class TableRow {

        /// <summary>
        /// Cells
        /// </summary>
        public IList<TableCell> Cells { get; set; }
        /// <summary>
        /// Height
        /// </summary>
        public Single? Height { get; set; }
    }
}
