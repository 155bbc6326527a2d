/*
 * Innermost text filter, for runs within a paragraph, with leaf filters for text and run format.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class RunFilterDto : IRunOfficeExtractorFilterDto
    {
        public bool? Include { get; set; }

        public BasicFilterDto Text { get; set; }

        public BasicFilterDto RunFormat { get; set; }
    }
}
