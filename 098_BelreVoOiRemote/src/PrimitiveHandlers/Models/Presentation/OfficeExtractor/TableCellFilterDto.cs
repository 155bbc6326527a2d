namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    /// <summary>
    /// Concrete subclass that lets a cell reuse the shape section filter. Through its Table member,
    /// the filter tree can recurse into nested tables.
    /// </summary>
    public class CellShapeSectionFilterDto : BaseShapeSectionFilterDto
    {
    }

    public class TableCellFilterDto : IRunOfficeExtractorFilterDto
    {
        /// <inheritdoc />
        public bool? Include { get; set; }

        /// <summary>
        /// Filters the borders of the table cells.
        /// </summary>
        public BasicFilterDto Borders { get; set; }

        /// <summary>
        /// Filters the table cell section of the table. 
        /// </summary>
        public CellShapeSectionFilterDto Shape { get; set; }
    }
}
