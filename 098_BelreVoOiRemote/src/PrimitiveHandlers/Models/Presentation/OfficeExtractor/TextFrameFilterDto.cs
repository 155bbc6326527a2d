/*
 * Filters a shape's text frame, with leaf filters for text and frame format and a nested paragraph
 * filter.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class TextFrameFilterDto : IRunOfficeExtractorFilterDto
    {
        public bool? Include { get; set; }

        public BasicFilterDto Text { get; set; }

        public BasicFilterDto TextFrameFormat { get; set; }

        public ParagraphFilterDto Paragraphs { get; set; }
    }
}
