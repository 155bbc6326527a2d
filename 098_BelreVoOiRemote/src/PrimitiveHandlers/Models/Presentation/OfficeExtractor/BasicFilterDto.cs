/*
 * Leaf filter holding only a nullable Include flag.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class BasicFilterDto : IRunOfficeExtractorFilterDto
    {
        public bool? Include { get; set; }
    }
}
