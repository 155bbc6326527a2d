/*
 * Filters paragraphs within a text frame, with leaf filters for text and paragraph format and a
 * nested run filter.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class ParagraphFilterDto : IRunOfficeExtractorFilterDto
    {
        public bool? Include { get; set; }

        public BasicFilterDto Text { get; set; }

        public BasicFilterDto ParagraphFormat { get; set; }

        public RunFilterDto Runs { get; set; }
    }
}
