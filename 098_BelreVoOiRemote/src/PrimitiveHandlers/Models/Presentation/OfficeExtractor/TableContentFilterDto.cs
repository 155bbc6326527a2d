/*
 * Filters table content, with an optional cell range, a background leaf filter and a nested
 * per-cell filter.
 */
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class TableContentFilterDto : IRunOfficeExtractorFilterDto
    {
        public bool? Include { get; set; }
        
        public CellRangeDto Range { get; set; }

        public BasicFilterDto Background { get; set; }

        public TableCellFilterDto Cell { get; set; }
    }
}
