/*
 * Selects slides by optional start and end values or by an id.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class SlideRangeDto
    {
        public int? Start { get; set; }

        public int? End { get; set; }

        public string Id { get; set; }
    }
}
