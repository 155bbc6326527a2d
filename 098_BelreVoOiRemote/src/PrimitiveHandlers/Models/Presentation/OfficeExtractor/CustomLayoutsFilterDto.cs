/*
 * Filters custom layouts, optionally by a list of names, with child filters for background,
 * headers and footers, and layout shapes.
 */
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class CustomLayoutsFilterDto : IRunOfficeExtractorFilterDto
    {
        /// <inheritdoc />
        public bool? Include { get; set; }

        public IList<string> Names { get; set; }

        public BasicFilterDto Background { get; set; }

        public BasicFilterDto HeadersFooters { get; set; }

        public LayoutShapesFilterDto Shapes { get; set; }
    }
}
