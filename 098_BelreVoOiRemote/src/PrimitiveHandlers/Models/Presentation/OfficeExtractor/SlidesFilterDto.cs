/*
 * Filters slides, all under a nullable Include flag. It selects by ranges or ids, nests a
 * shape-section filter, and has leaf filters for tags, background, headers and footers, and notes
 * page.
 */
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class SlidesFilterDto : IRunOfficeExtractorFilterDto
    {
        public bool? Include { get; set; }

        public IList<SlideRangeDto> Ranges { get; set; }

        public IList<string> Ids { get; set; }

        public ShapesFilterDto Shapes { get; set; }

        public BasicFilterDto Tags { get; set; }

        public BasicFilterDto Background { get; set; }

        public BasicFilterDto HeadersFooters { get; set; }

        public BasicFilterDto NotesPage { get; set; }
    }
}
