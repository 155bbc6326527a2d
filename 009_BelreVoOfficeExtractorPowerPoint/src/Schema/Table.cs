namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema {


    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Table
    /// </summary>
    public partial class Table {

        /// <summary>
        /// Background
        /// </summary>
        public TableBackground Background { get; set; }
        /// <summary>
        /// FirstCol
        /// </summary>
        public Boolean? FirstCol { get; set; }
        /// <summary>
        /// FirstRow
        /// </summary>
        public Boolean? FirstRow { get; set; }
        /// <summary>
        /// HorizBanding
        /// </summary>
        public Boolean? HorizBanding { get; set; }
        /// <summary>
        /// LastCol
        /// </summary>
        public Boolean? LastCol { get; set; }
        /// <summary>
        /// LastRow
        /// </summary>
        public Boolean? LastRow { get; set; }
        /// <summary>
        /// StartRowIndex
        /// </summary>
        public Int32? StartRowIndex { get; set; }
        /// <summary>
        /// EndRowIndex
        /// </summary>
        public Int32? EndRowIndex { get; set; }
        /// <summary>
        /// StartColumnIndex
        /// </summary>
        public Int32? StartColumnIndex { get; set; }
        /// <summary>
        /// EndColumnIndex
        /// </summary>
        public Int32? EndColumnIndex { get; set; }
        /// <summary>
        /// Columns
        /// </summary>
        public IList<TableColumn> Columns { get; set; }
        /// <summary>
        /// Rows
        /// </summary>
        public IList<TableRow> Rows { get; set; }
        /// <summary>
        /// Style
        /// </summary>
        public TableStyle Style { get; set; }
        /// <summary>
        /// Title
        /// </summary>
        public String Title { get; set; }
        /// <summary>
        /// VertBanding
        /// </summary>
        public Boolean? VertBanding { get; set; }
    }
}
